' Printer entity with a required description of up to 100 characters and a required path of up to
' 200. Display labels come from DisplayResources.
Imports System.ComponentModel.DataAnnotations

Public Class Printer
    Public Property PrinterID As Integer
    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    <Display(Name:="PrinterDescription", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Description As String
    <Required>
    <MaxLength(200, ErrorMessage:="The field Name on server can be a maximum of 200 characters long.")>
    <Display(Name:="Path", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Path As String
    ''' <summary>
    ''' Links this printer to dispensaries through DispensaryPrinter rows.
    ''' </summary>
    Public Overridable Property DispensaryPrinters As List(Of DispensaryPrinter)

End Class
