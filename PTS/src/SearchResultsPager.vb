' Carries three independent integer properties, each defaulting to zero, with no validation.
Imports System.Web.Mvc

Public Class SearchResultsPager
    Public Property Page As Integer
    Public Property MaxPages As Integer
    Public Property UserViewID As Integer
End Class
