' Entities and DTOs: GTIN barcodes belonging to a drug, a drug filter, mappings from e-prescribing
' order type and subtype to a prescription type, and timed user events with a per-user search
' summary.
Imports System.ComponentModel.DataAnnotations

Public Class GTIN

    <MaxLength(20)>
    Property GTINID() As String

    <MaxLength(100)>
    Property DrugID() As String

    Property Description() As String


    ''' <summary>
    ''' Drug.GTINs already points down to its GTINs, so skipping this back-reference keeps JSON
    ''' serialization from looping between a drug and its GTINs.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> _
    Public Overridable Property Drug() As Drug

End Class

Public Class DrugFilter

    <MaxLength(100)>
    Public Property DrugID() As String

    Public Property DrugDescription() As String

End Class

Public Class EPrescribeOrderTypeMapping

    Property EPrescribeOrderTypeMappingID() As Integer
    Property OrderType As String
    Property SubType As String

    Property PrescriptionTypeID() As Integer

    <Newtonsoft.Json.JsonIgnore()> _
    Public Overridable Property PrescriptionType() As PrescriptionType

End Class

Public Class [Event]

    Property EventID() As Integer

    <Required>
    Property IsWaiting() As Boolean

    <Required>
    Property Started() As DateTime

    ''' <summary>
    ''' Ended and PrescriptionID are nullable, so an event can be stored without an end time or a
    ''' prescription.
    ''' </summary>
    Property Ended() As Nullable(Of DateTime)

    Property ActivityID() As Integer

    Property PrescriptionID() As Nullable(Of Integer)

    <MaxLength(128)>
    <Required>
    Property PTSUserID() As String

    Public Overridable Property Activity() As Activity

    Public Overridable Property Prescription() As Prescription
    Public Overridable Property PTSUser() As PTSUser

End Class

Public Class EventSearchResult

    Property PTSUserName() As String
    Property NoOfActivities() As Integer
    Property TotalHHMMDuration() As String

End Class
