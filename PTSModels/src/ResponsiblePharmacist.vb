' Records a user's period as responsible pharmacist at a dispensary, with who recorded it and
' when.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Public Class ResponsiblePharmacist
    Public Property ResponsiblePharmacistID As Integer

    <MaxLength(128)>
    Public Property PTSUserID As String

    Public Property DispensaryID As Integer
    Public Property Started As Date
    ''' <summary>
    ''' Null leaves the period without an end date.
    ''' </summary>
    Public Property Ended As Nullable(Of Date)
    Public Property Recorded As Date

    <MaxLength(128)>
    Public Property RecordedByID As String

    ''' <summary>
    ''' Not stored; holds a user assigned at runtime.
    ''' </summary>
    <Schema.NotMapped>
    Public Property ViewingUser As PTSUser

    Overridable Property PTSUser As PTSUser
    Overridable Property Dispensary As Dispensary

End Class
