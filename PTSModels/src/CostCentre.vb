' Defines a cost centre keyed by a string code of at most 10 characters rather than a generated
' number. New instances start Active.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Public Class CostCentre
    <Display(Name:="CostCentre", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(10)>
    <Required>
    Public Property CostCentreID As String
    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    <Display(Name:="Description", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Description As String
    <Required>
    Public Property Active As Boolean = True
End Class
