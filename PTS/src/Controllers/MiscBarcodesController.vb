' Searches the signed-in user's misc barcodes for a query and returns the matches as JSON that GET
' requests may read.
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity

Namespace Controllers
Public Class MiscBarcodesController
    Inherits System.Web.Mvc.Controller

    Function MiscBarcodesSearch(q As String) As JsonResult
        Using ctx As New PTSModels.ApplicationDbContext
            ' A missing or empty query skips the search, so the action returns Nothing instead of
            ' JSON.
            If q <> "" Then
                Dim MiscBarcodes = ctx.SearchMiscBarcodesForUser(User.Identity.GetUserId(), q)
                Return Json(MiscBarcodes, JsonRequestBehavior.AllowGet)
            End If
        End Using
        Return Nothing
    End Function

End Class
End Namespace
