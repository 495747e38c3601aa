' A ward stock item extended with a last check date and a balance flag, excluded from database
' mapping.
Imports System.ComponentModel.DataAnnotations.Schema

<NotMapped()>
Public Class BalanceCheckViewModel
    Inherits WardStockItem
    Public Property LastCheckDate As DateTime
    Public Property BalanceCheck As Boolean = False
End Class
