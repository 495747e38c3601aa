' Holds one drug line on a patient: the drug, the prescribed and dispensed dose counts and the
' dose frequency, with attributes bounding each value. PatientViewModel counts these lines to work
' out its item totals.
Imports System.ComponentModel.DataAnnotations

Public Class PatientDrugViewModel
#Region "Properties"
    Public Property PatientDrugViewModelID As Guid = Guid.NewGuid
    <Required>
    Public Property PatientViewModelID As Guid

    <Required, MaxLength(100)>
    Public Property DrugID As String

    <Required, Range(0.0R, 1000.0R)>
    Public Property NoOfDoses As Decimal

    ''' <summary>
    ''' Nullable, so a count that was never entered stays Nothing. The parent's dispensed-item count
    ''' only includes lines where this is above zero, so Nothing or 0 leaves the line out.
    ''' </summary>
    <Range(0.0R, 1000.0R)>
    <Required(ErrorMessage:="Please enter the number of Doses!")>
    <Display(Name:="noOfDosesDispensed", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property NoOfDosesDispensed As Decimal?

    <MaxLength(250)>
    Public Property DoseFrequency As String
    Public Property IsWardStock As Boolean

    Public Property ShowDoseUnits As Boolean
    Public Property ShowDoseFrequency As Boolean
#End Region
#Region "Foreign keys"
    Public Overridable Property PatientViewModel As PatientViewModel
    Public Overridable Property Drug As Drug
#End Region
End Class
