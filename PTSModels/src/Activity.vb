' Defines an activity record whose data-annotation attributes drive validation: the description is
' required and at most 100 characters, and the colour is at most six characters. Display labels
' come from the DisplayResources resource class by each Name key. The record also holds the list
' of job roles it relates to.
Imports System.ComponentModel.DataAnnotations

Public Class Activity

    Public Property ActivityID As Integer

    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    <Display(Name:="Description", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Description As String

    <Display(Name:="PrescriptionRelated", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property PrescriptionRelated As Boolean

    <MaxLength(6)>
    <Display(Name:="Colour", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Colour As String

    <Display(Name:="Instant", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Instant As Boolean

    <Display(Name:="CheckNoOfItems", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property CheckNoOfItems As Boolean

    <Display(Name:="ShowOnErrorRecordings", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ShowOnErrorRecordings As Boolean

    <Display(Name:="TargetElapsedMins", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property TargetElapsedMins As Integer = 0

    <Display(Name:="ChartOrder", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ChartOrder As Integer = -1

    ' Foreign Key relationships
    Public Overridable Property JobRoles As List(Of JobRole)

End Class
