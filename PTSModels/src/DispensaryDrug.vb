' Entity classes linking a dispensary to its drugs, bank-holiday dates and printers, plus a
' validation attribute for ticket-number formats. DispensaryPrinter stores its automated-default
' prescription types as a comma-separated ID string and, on each read, resolves them to sorted
' descriptions through a new database context.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class DispensaryDrug

    Property DispensaryDrugID() As Integer
    Property DispensaryID() As Integer
    <MaxLength(100)>
    Property DrugID() As String


    Public Overridable Property Drug() As Drug

End Class

Public Class DispensaryBankHoliday

    Property DispensaryBankHolidayID() As Integer
    Property DispensaryID() As Integer
    Property [Date]() As DateTime

End Class


<AttributeUsage(AttributeTargets.Property)>
Public Class TicketFormatIsValidAttribute
    Inherits ValidationAttribute

    ''' <summary>
    ''' A value whose text has no "#" fails; a Nothing value throws on ToString, is caught, and
    ''' passes.
    ''' </summary>
    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult

        Try
            If Not value.ToString.Contains("#") Then
                Return New ValidationResult("Ticket No. format must contain a #")
            End If
        Catch ex As Exception
            Return ValidationResult.Success
        End Try

        Return ValidationResult.Success

    End Function

End Class


Public Class DispensaryPrinter

    Property DispensaryPrinterID() As Integer

    <Required>
    Property DispensaryID() As Integer

    <Required>
    Property PrinterID() As Integer

    Property isAutomatedDefault() As String

    Public Overridable Property Printer As Printer


    <NotMapped>
    Public ReadOnly Property DefaultForTypesList()

        Get
            ' If maps Nothing to "", which splits into one empty entry that matches no ID, so the
            ' result is "".
            Dim arr = If(isAutomatedDefault, "").Split(",")
            If arr.Length > 0 Then
                Dim t As String()
                Using _db As New ApplicationDbContext

                    ' For "3,1" the IDs are compared as strings, and the matching descriptions are
                    ' sorted alphabetically before being joined with ", ".
                    t = _db.PrescriptionTypes.Where(Function(p) arr.Contains(p.PrescriptionTypeID.ToString)).Select(Function(p) p.Description).OrderBy(Function(d) d).ToArray

                End Using

                Return String.Join(", ", t)
            End If


            Return ""
        End Get

    End Property

    <Newtonsoft.Json.JsonIgnore()> _
    Public Overridable Property Dispensary As Dispensary

End Class
