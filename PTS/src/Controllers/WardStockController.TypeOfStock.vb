' Adds a private three-value stock-type enumeration to the ward stock controller, visible only
' within this controller class.
#Region " Imports "

Imports System.Web.Mvc
Imports System.Data.Entity
Imports PTSModels
Imports PTS.Models
Imports System.Transactions

#End Region

Namespace Controllers

    Partial Public Class WardStockController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' With no explicit values, Ward is 0, PatientsOwn is 1 and TTOMedication is 2.
        ''' </summary>
        Private Enum TypeOfStock
            Ward
            PatientsOwn
            TTOMedication
        End Enum


    End Class

End Namespace
