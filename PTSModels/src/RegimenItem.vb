' Entity for one drug line in a regimen, linking a regimen, prescription type and drug with a dose
' amount, schedule and repetition unit.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Public Class RegimenItem
    Public Sub New()
        ' New items default to weekly repetition.
        Me.RepetitionType = RepetitionTypes.Weekly
    End Sub

    <Required>
    <Schema.DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property RegimenItemID As Integer
    <Required>
    Public Property RegimenID As Integer
    <Required>
    Public Property PrescriptionTypeID As Integer

    <Required, MaxLength(100)>
    Public Property DrugID As String
    ''' <summary>
    ''' Validation accepts schedules from -300 to 300 inclusive, so negative values pass.
    ''' </summary>
    <Range(-300, 300)>
    Public Property Schedule As Integer
    <Required>
    Public Property Doses As Decimal
    <Required>
    Public Property WeeklyRepititions As Integer
    <Required>
    Public Property RepetitionType As RepetitionTypes

    Overridable Property PrescriptionType As PrescriptionType
    Overridable Property Drug As Drug

    ''' <summary>
    ''' Stored as 1 to 3, so 0 is not a defined member; the Display names give plural unit labels.
    ''' </summary>
    Public Enum RepetitionTypes
        <Display(Name:="Weeks")>
        Weekly = 1
        <Display(Name:="Fortnights")>
        Fortnightly = 2
        <Display(Name:="Months")>
        Monthly = 3
    End Enum
End Class
