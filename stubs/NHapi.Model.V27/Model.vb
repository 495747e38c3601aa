' Stand-in for NHapi.Model.V27: the HL7 2.7 OMG_O19 (general clinical order) message; its fields are set and read through Terser.
Namespace NHapi.Model.V27.Segment
    Public Class PID : Inherits AbstractSegment
        Public Sub New()
            ' The library's V27 PID, ORC and OBR declare each field with a type and an accessor
            ' property. These stub segments declare no fields and no accessors.
            MyBase.New("PID")
        End Sub
    End Class

    Public Class ORC : Inherits AbstractSegment
        Public Sub New()
            MyBase.New("ORC")
        End Sub
    End Class

    Public Class OBR : Inherits AbstractSegment
        Public Sub New()
            MyBase.New("OBR")
        End Sub
    End Class
End Namespace

Namespace NHapi.Model.V27.Group
    Public Class OMG_O19_PATIENT : Inherits AbstractGroup
        Public Sub New()
            Add("PID", GetType(PID), False)
            Add("PD1 PRT* NTE* NK1*")
            Add("PATIENT_VISIT", GetType(OMG_O19_PATIENT_VISIT), False)
            Add("AL1*")
        End Sub
        Public ReadOnly Property PID As PID
            Get
                Return GetStructure("PID")
            End Get
        End Property
    End Class

    Public Class OMG_O19_PATIENT_VISIT : Inherits AbstractGroup
        Public Sub New()
            Add("PV1 PV2 PRT*")
        End Sub
    End Class

    Public Class OMG_O19_ORDER : Inherits AbstractGroup
        Public Sub New()
            Add("ORC", GetType(ORC), False)
            Add("PRT*")
            Add("TIMING", GetType(OMG_O19_TIMING), True)
            Add("OBSERVATION_REQUEST", GetType(OMG_O19_OBSERVATION_REQUEST), False)
            Add("FT1* BLG")
        End Sub
        Public ReadOnly Property ORC As ORC
            Get
                Return GetStructure("ORC")
            End Get
        End Property
        Public ReadOnly Property OBSERVATION_REQUEST As OMG_O19_OBSERVATION_REQUEST
            Get
                Return GetStructure("OBSERVATION_REQUEST")
            End Get
        End Property
    End Class

    Public Class OMG_O19_TIMING : Inherits AbstractGroup
        Public Sub New()
            Add("TQ1 TQ2*")
        End Sub
    End Class

    Public Class OMG_O19_OBSERVATION_REQUEST : Inherits AbstractGroup
        Public Sub New()
            Add("OBR", GetType(OBR), False)
            Add("PRT* NTE* DG1*")
        End Sub
        Public ReadOnly Property OBR As OBR
            Get
                Return GetStructure("OBR")
            End Get
        End Property
    End Class
End Namespace

Namespace NHapi.Model.V27.Message
    Public Class OMG_O19 : Inherits AbstractMessage
        Public Sub New()
            Add("SFT* UAC NTE*")
            Add("PATIENT", GetType(OMG_O19_PATIENT), False)
            Add("ORDER", GetType(OMG_O19_ORDER), True)
        End Sub
        Public ReadOnly Property PATIENT As OMG_O19_PATIENT
            Get
                Return GetStructure("PATIENT")
            End Get
        End Property
        Public Function GetORDER(rep As Integer) As OMG_O19_ORDER
            Return GetStructure("ORDER", rep)
        End Function
    End Class
End Namespace
