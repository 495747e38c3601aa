' A flat row describing one ward stock transaction for search results. Each ID (drug, ward,
' dispensary, instigator, witness) sits next to its display text, so a row can be shown as it
' stands. The transaction kind reuses the WardStockTransaction enum.
Imports System.ComponentModel.DataAnnotations.Schema

Public Class TransactionSearchResult
    Public Property TransactionID As Long
    ''' <summary>
    ''' Holds the numeric transaction kind, with TypeDescription carrying the text shown alongside
    ''' it.
    ''' </summary>
    Public Property Type As WardStockTransaction.TypeOfTransaction
    Public Property TypeDescription As String
    Public Property GroupedTypeDescription As Object
    Public Property GroupedTypeColour As String
    Public Property RequisitionNumber As String
    Public Property TransactionDate As Date
    Public Property InstigatorID As String
    Public Property InstigatorName As String
    Public Property WitnessID As String
    Public Property WitnessName As String
    Public Property DrugID As String
    Public Property DrugDescription As String
    ''' <summary>
    ''' Nullable, so a row may carry no ward.
    ''' </summary>
    Public Property WardID As Integer?
    Public Property WardDescription As String
    Public Property DispensaryID As Integer?
    Public Property DispensaryDescription As String
    ''' <summary>
    ''' Defaults to 0, so a row with no dose figure reports zero rather than nothing.
    ''' </summary>
    Public Property NoOfDoses As Decimal = 0
    Public Property DoseUnitDescription As String
    Public Property PatientName As String
    ''' <summary>
    ''' Nullable, so a row may carry no destination ward.
    ''' </summary>
    Public Property ToWardID As Integer?
    Public Property ToWardDescription As String
    Public Property ReasonForAmendmentDescription As String

End Class
