' A data-contract record tying a patient to a drug, with dose counts and a frequency. Patient and
' Drug have no DataMember, so only the scalar values are serialized.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<DataContract()>
Public Class PatientDrug



    <DataMember()>
    Public Property PatientDrugID As Integer

    <DataMember()>
    Public Property PatientID As Integer


    <DataMember()>
    <MaxLength(100)>
    Public Property DrugID As String

    <MaxLength(50)>
    <DataMember()>
    Public Property uniqueDrugID As String


    ''' <summary>
    ''' Both dose counts default to 1, not 0, and may range up to 500000.
    ''' </summary>
    <DataMember()>
    <Range(0.0, 500000.0)>
    Public Property NoOfDoses As Decimal = 1

    <DataMember()>
    <Range(0.0, 500000.0)>
    Public Property NoOfDosesDispensed As Decimal = 1

    <DataMember()>
    <MaxLength(1000)>
    Public Property DoseFrequency As String


    Public Overridable Property Patient As Patient

    Public Overridable Property Drug As Drug


End Class
