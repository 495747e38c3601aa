' Nests a two-member enum in UsersController that tells a filter apart from a sort.
Option Strict Off
Option Explicit On

Imports System.Web.Mvc

Namespace Controllers

    Partial Public Class UsersController
        Inherits Controller

        Public Enum filterListType

            Filter
            Sort

        End Enum

    End Class

End Namespace
