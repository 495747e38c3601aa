Imports PTSModels

Namespace Controllers
    Partial Public Class WardStockController

        ''' <summary>
        ''' A requisition number can be received once for each stock item.
        ''' </summary>
        Private Function checkRequisitionNumber(item As WardStockItem, transaction As WardStockTransaction, ByRef errorMessage As String) As Boolean
            Using db As New ApplicationDbContext
                Dim itemId = item.WardStockItemID, number = transaction.RequisitionNumber
                ' Only an earlier ReceiveWardStock row with the same item and requisition number
                ' blocks the receipt. For example, if number R1 has already been received for item
                ' 5, another R1 for item 5 is rejected, but R1 for item 6 is accepted.
                If db.WardStockTransactions.Any(Function(t) t.WardStockItemID = itemId And t.RequisitionNumber = number And t.TransactionType = WardStockTransaction.TypeOfTransaction.ReceiveWardStock) Then
                    errorMessage = "Requisition number " & number & " has already been received for this item."
                    Return False
                End If
            End Using
            ' When no earlier receipt matches, errorMessage is left as the caller passed it.
            Return True
        End Function

    End Class
End Namespace
