' Stand-in for NHapi.Model.V24: HL7 2.4 types, the PID segment and the QBP_Q21 / RSP_K21 messages.
Namespace NHapi.Model.V24.Datatype
    Public Class ST : Inherits AbstractPrimitive : End Class
    Public Class ID : Inherits AbstractPrimitive : End Class
    Public Class [IS] : Inherits AbstractPrimitive : End Class
    Public Class TN : Inherits AbstractPrimitive : End Class

    Public Class TS : Inherits AbstractComposite
        Public Sub New()
            MyBase.New(GetType(DateTimePrimitive), GetType(ID))
        End Sub
        Public ReadOnly Property TimeOfAnEvent As DateTimePrimitive
            Get
                Return Components(0)
            End Get
        End Property
    End Class

    Public Class CX : Inherits AbstractComposite
        Public Sub New()
            ' The two unset slots, assigning authority and assigning facility, are generic
            ' composites here rather than NHapi's HD type, and components after the sixth become
            ' generic when first asked for.
            MyBase.New(GetType(ST), GetType(ST), GetType(V24.Datatype.ID), Nothing, GetType(V24.Datatype.ID), Nothing)
        End Sub
        Public ReadOnly Property ID As ST
            Get
                Return Components(0)
            End Get
        End Property
        Public ReadOnly Property IdentifierTypeCode As V24.Datatype.ID
            Get
                Return Components(4)
            End Get
        End Property
    End Class

    Public Class FN : Inherits AbstractComposite
        Public Sub New()
            ' Only the surname is typed; NHapi's FN also has four further string components, which
            ' here are created as generic ones on demand.
            MyBase.New(GetType(ST))
        End Sub
        Public ReadOnly Property Surname As ST
            Get
                Return Components(0)
            End Get
        End Property
    End Class

    Public Class XPN : Inherits AbstractComposite
        Public Sub New()
            MyBase.New(GetType(FN), GetType(ST), GetType(ST), GetType(ST), GetType(ST), GetType([IS]), GetType(ID))
        End Sub
        Public ReadOnly Property FamilyName As FN
            Get
                Return Components(0)
            End Get
        End Property
        Public ReadOnly Property GivenName As ST
            Get
                Return Components(1)
            End Get
        End Property
        Public ReadOnly Property PrefixEgDR As ST
            Get
                Return Components(4)
            End Get
        End Property
    End Class

    Public Class SAD : Inherits AbstractComposite
        Public Sub New()
            MyBase.New(GetType(ST), GetType(ST), GetType(ST))
        End Sub
        Public ReadOnly Property StreetOrMailingAddress As ST
            Get
                Return Components(0)
            End Get
        End Property
    End Class

    Public Class XAD : Inherits AbstractComposite
        Public Sub New()
            MyBase.New(GetType(SAD), GetType(ST), GetType(ST), GetType(ST), GetType(ST), GetType(ID), GetType(ID), GetType(ST), GetType([IS]), GetType([IS]), GetType(ID))
        End Sub
        Public ReadOnly Property StreetAddress As SAD
            Get
                Return Components(0)
            End Get
        End Property
    End Class

    Public Class XTN : Inherits AbstractComposite
        Public Sub New()
            ' Only the first four of NHapi's XTN components are typed; the numeric ones after
            ' them, such as area code and phone number, are generic here.
            MyBase.New(GetType(TN), GetType(ID), GetType(ID), GetType(ST))
        End Sub
        Public ReadOnly Property Get9999999X99999CAnyText As TN
            Get
                Return Components(0)
            End Get
        End Property
    End Class
End Namespace

Namespace NHapi.Model.V24.Segment
    ''' <summary>PID with the fields this app reads typed (3, 5, 7, 8, 11, 13, 14); others are generic.</summary>
    Public Class PID : Inherits AbstractSegment
        Public Sub New()
            MyBase.New("PID", Nothing, Nothing, GetType(CX), Nothing, GetType(XPN), Nothing, GetType(TS), GetType([IS]), Nothing, Nothing, GetType(XAD), Nothing, GetType(XTN), GetType(XTN))
        End Sub
        Public Function GetPatientIdentifierList() As CX()
            Return GetField(3).Cast(Of CX).ToArray
        End Function
        Public Function GetPatientName(rep As Integer) As XPN
            Return GetField(5, rep)
        End Function
        Public ReadOnly Property DateTimeOfBirth As TS
            Get
                Return GetField(7, 0)
            End Get
        End Property
        Public ReadOnly Property AdministrativeSex As [IS]
            Get
                Return GetField(8, 0)
            End Get
        End Property
        Public Function GetPatientAddress() As XAD()
            Return GetField(11).Cast(Of XAD).ToArray
        End Function
    End Class
End Namespace

Namespace NHapi.Model.V24.Group
    Public Class RSP_K21_QUERY_RESPONSE : Inherits AbstractGroup
        Public Sub New()
            Add("PID", GetType(PID), False)
            Add("PD1 NK1* QRI")
        End Sub
        Public ReadOnly Property PID As PID
            Get
                Return GetStructure("PID")
            End Get
        End Property
    End Class
End Namespace

Namespace NHapi.Model.V24.Message
    Public Class QBP_Q21 : Inherits AbstractMessage
        Public Sub New()
            Add("QPD RCP DSC")
        End Sub
    End Class

    Public Class RSP_K21 : Inherits AbstractMessage
        Public Sub New()
            Add("MSA ERR QAK QPD")
            Add("QUERY_RESPONSE", GetType(RSP_K21_QUERY_RESPONSE), False)
            Add("DSC")
        End Sub
        Public ReadOnly Property QUERY_RESPONSE As RSP_K21_QUERY_RESPONSE
            Get
                Return GetStructure("QUERY_RESPONSE")
            End Get
        End Property
    End Class
End Namespace
