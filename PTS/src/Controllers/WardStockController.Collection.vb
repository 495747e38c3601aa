' Builds the partial views for administering ward stock and for collecting against a transaction,
' and saves the collection note. The administer dialog gets an unsaved transaction as its model,
' plus ViewBag lists of the user's wards and the ward's inpatients, with the patient ID type
' chosen by an app setting. The collect dialog only carries the transaction ID, which the client
' posts back with the note to SaveCollection, which answers with a success flag and message as
' JSON.
Imports System.Data.Entity
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels
Imports PTSPatientLookup

Namespace Controllers
    Partial Public Class WardStockController
        Inherits Controller

        ''' <summary>
        ''' Display Administer Dialog
        ''' </summary>
        Function ShowAdministerDialog(ByVal WardStockItemID As Integer) As PartialViewResult

            Using ctx As New PTSModels.ApplicationDbContext()
                Dim item = ctx.GetWardStockItem(WardStockItemID)

                Dim ptDisabled = ctx.GetAppSetting("CDPATID")
                Dim sDisabled As New List(Of KeyValuePair(Of String, String))

                ' patient search list
                Dim patsError As String = ""

                Try
                    ' Only the exact value "LOCAL" selects local IDs; any other value falls
                    ' through to national IDs.
                    If ptDisabled = "LOCAL" Then
                        ViewBag.patientIdDescription = ctx.GetAppSetting("LOCALID")
                        ViewBag.patientList = PatientLookup.GetActiveInpatientsOnWard(item.Ward.EPrescribingID, PatientLookup.PatientIdTypes.Local, patsError)
                    Else
                        ViewBag.patientIdDescription = ctx.GetAppSetting("NATIONALID")
                        ViewBag.patientList = PatientLookup.GetActiveInpatientsOnWard(item.Ward.EPrescribingID, PatientLookup.PatientIdTypes.National, patsError)
                    End If

                    ' The lookup can report failure through patsError without throwing; the error
                    ' is logged but whatever list it returned is still given to the view.
                    If patsError <> "" Then
                        Elmah.ErrorSignal.FromCurrentContext().Raise(New Exception("PatientLookup.GetActiveInpatientsOnWard returned an error: " & patsError))
                    End If
                Catch ex As Exception
                    ' log the error and leave the patient list empty
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    ' On an exception the description falls back to the local ID label and the
                    ' view receives no patient list.
                    ViewBag.patientIdDescription = ctx.GetAppSetting("LOCALID")
                    ViewBag.patientList = Nothing
                End Try

                ' Ward choices come from the list returned for the signed-in user, with WardID as
                ' each option's value and Description as its text.
                ViewBag.Wards = New SelectList(ctx.GetWardListForUser(User.Identity.GetUserId(), False), "WardID", "Description")

                ' initialise transaction for form
                Dim transaction As New WardStockTransaction With {
                    .NoOfPatientDoses = Nothing,
                    .NoOfStockDoses = Nothing,
                    .TransactionDate = Date.Now,
                    .TransactionType = WardStockTransaction.TypeOfTransaction.AdministerWardStock,
                    .WardStockItemID = WardStockItemID,
                    .WardStockItem = item
                }

                Return PartialView("AdministerDialog", transaction)
            End Using
        End Function

        Function ShowCollectDialog(ByVal WardStockTransactionID As Integer) As PartialViewResult
            Using _db As New PTSModels.ApplicationDbContext()
                ViewBag.WardStockTransactionId = WardStockTransactionID
                Return PartialView("CollectDialog")
            End Using

        End Function

        <HttpPost()> <ValidateInput(False)> Function SaveCollection(ByVal WardStockTransactionId As Integer, ByVal CollectionNote As String) As JsonResult
            Using _db As New PTSModels.ApplicationDbContext()
                Dim tzn = (From t In _db.WardStockTransactions Where t.WardStockTransactionID = WardStockTransactionId).FirstOrDefault()
                If Not IsNothing(tzn) Then

                    ' Notes accumulate, with a break tag between the old and new text, so existing
                    ' "A" plus note "B" gives "A<br/>B".
                    If tzn.ReasonNotes <> "" Then tzn.ReasonNotes &= "<br/>"
                    ' The note is HTML-encoded before line breaks become break tags, so those tags
                    ' are its only markup; CRLF is replaced first so a Windows line break gives
                    ' one tag, not two.
                    tzn.ReasonNotes &= Server.HtmlEncode(CollectionNote).Replace(vbCrLf, "<br/>").Replace(vbLf, "<br/>").Replace(vbCr, "<br/>")
                    Try
                        _db.SaveChanges()
                        Return Json(New With {.success = True, .message = ""}, JsonRequestBehavior.AllowGet)
                    Catch ex As Exception
                        Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                        Return Json(New With {.success = False, .message = ex.Message}, JsonRequestBehavior.AllowGet)
                    End Try
                End If
                ' Reached only when no transaction has the given ID.
                Return Json(New With {.success = False, .message = "Unknown Transaction."}, JsonRequestBehavior.AllowGet)
            End Using
        End Function

    End Class
End Namespace
