' Pairs a name with lists of default homepage tabs and claims, both starting empty.
Imports System.Security.Claims

Public Class UserTemplate

    Public Property UserTemplateId As Integer
    Public Property Name As String
    Public Property defaultTabs As New List(Of HomepageTab)
    Public Property defaultClaims As New List(Of Claim)

End Class
