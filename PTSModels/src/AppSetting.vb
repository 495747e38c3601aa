' Defines a stored name-value setting whose ID, Name and Value are required and length-capped by
' validation attributes. AllowHtml lets MVC model binding accept markup in Value, and NotMapped
' keeps Test and AnotherTest out of the database.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Web.Mvc

Public Class AppSetting
    <Required>
    <MaxLength(10, ErrorMessage:="The field ID can be a maximum of 10 characters long.")>
    Public Property AppSettingID As String
    <Required>
    <MaxLength(50, ErrorMessage:="The field Name can be a maximum of 50 characters long.")>
    Public Property Name As String
    <Required>
    <MaxLength(2000, ErrorMessage:="The field Value can be a maximum of 2000 characters long.")>
    <AllowHtml>
    Public Property Value As String
    Public Property Description As String
    <NotMapped>
    Public Property Test As String
    <NotMapped>
    Public Property AnotherTest As String
End Class
