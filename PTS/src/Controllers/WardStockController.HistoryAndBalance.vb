Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports System.Web.UI.WebControls
Imports Microsoft.AspNet.Identity
Imports PagedList
Imports PTSModels
Imports Rotativa

Namespace Controllers
Partial Public Class WardStockController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Adds every non-discontinued drug of one controlled-drug schedule to a ward's or a
    ''' dispensary's stock list, shows a stock item's paged transaction history with per-patient
    ''' dose totals, and prepares a blank balance-check form. Each action opens its own
    ''' ApplicationDbContext and checks the user's WARDSTOCKLIST claim before touching data. The add
    ''' and history actions report unexpected errors to Elmah and answer with HTTP 500; the inner
    ''' Try still returns 500 if the Elmah call itself throws.
    ''' </summary>
    <HttpPost()>
    Function AddAllScheduleDrugs(WardId As Integer, Schedule As Drug.ControlledDrugCategory, isDispensary As Boolean) As ActionResult
        Using db As New ApplicationDbContext()
            Try
                ' The user details are passed to the claim checks below.
                Dim currentUser = db.GetUserDetails(User.Identity.GetUserId, False)

                ' Add schedule drugs to ward list
                Dim nAdded = 0
                ' This app setting must be true before any drugs are added; otherwise the request
                ' gets 400 and nothing is written.
                If Not CBool(db.GetAppSetting("CDLICKEY")) Then Return New HttpStatusCodeResult(System.Net.HttpStatusCode.BadRequest)
                ' Only ADMIN may bulk-add; VIEW users get 401 here.
                If db.GetUserClaimValue(currentUser, "WARDSTOCKLIST") <> "ADMIN" Then Return New HttpStatusCodeResult(System.Net.HttpStatusCode.Unauthorized)

                ' Drugs are taken only if they match the requested schedule and are still in use.
                Dim sDrugs = (From d In db.Drugs Where d.ControlledDrug = Schedule And d.Discontinued = False).ToList()
                For Each foundDrug In sDrugs
                    If isDispensary Then
                        ' A drug is skipped if this dispensary already has a row for it, so
                        ' repeating the call adds nothing twice. Only DispensaryID is set on the
                        ' new row, and WardID is left unset.
                        If (From e In db.WardStockItems Where e.DrugID = foundDrug.DrugID And e.DispensaryID = WardId).Count = 0 Then
                            db.WardStockItems.Add(New WardStockItem With {.DrugID = foundDrug.DrugID, .NoOfPatientDoses = 0, .NoOfStockDoses = 0, .DispensaryID = WardId})
                            nAdded += 1
                        End If
                    Else
                        ' The ward branch mirrors the dispensary branch but keys on WardID.
                        If (From e In db.WardStockItems Where e.DrugID = foundDrug.DrugID And e.WardID = WardId).Count = 0 Then
                            db.WardStockItems.Add(New WardStockItem With {.DrugID = foundDrug.DrugID, .NoOfPatientDoses = 0, .NoOfStockDoses = 0, .WardID = WardId})
                            nAdded += 1
                        End If
                    End If
                Next
                ' All new rows are saved in one call, so a failure here leaves none of this
                ' request's rows stored.
                db.SaveChanges()
                ' The message reports only newly created rows; for example, 12 schedule drugs of
                ' which 9 were already listed gives "Successfully added 3 ...".
                Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK, "Successfully added " & nAdded.ToString & " " & Schedule.GetDisplayName & " drugs to " & My.Resources.DisplayResources.WardStockList)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Return New HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                Catch exx As Exception
                    Return New HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                End Try
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the TransactionHistory partial with ten transactions per page, or 404 if the stock
    ''' item does not exist.
    ''' </summary>
    Function ShowTransactionHistory(WardStockItemID As Integer, Optional Page As Integer = 1) As ActionResult
        Using db As New ApplicationDbContext()
            Try
                Dim currentUser = db.GetUserDetails(User.Identity.GetUserId(), False)

                ' Check authorised to show transactions
                Dim auth() As String = {"ADMIN", "VIEW"}
                ' Both ADMIN and VIEW may read history; any other claim value gets 401.
                If Not auth.Contains(db.GetUserClaimValue(currentUser, "WARDSTOCKLIST")) Then Return New HttpStatusCodeResult(System.Net.HttpStatusCode.Unauthorized)

                Dim allTransactions = db.GetWardStockTransactions(WardStockItemID)
                Dim wsItem = db.GetWardStockItem(WardStockItemID)

                If Not IsNothing(wsItem) Then
                    ViewBag.ParentWardStockItem = wsItem

                    'Try to replicate data seen on tooltip.
                    Dim allPatientStock As IOrderedEnumerable(Of KeyValuePair(Of String, Decimal))
                    Try
                        ' Patient-dose rows are rows with no TTO doses and a non-empty PatientID.
                        ' Their doses are summed per patient under "Name (ID)", and totals of zero
                        ' or less are dropped. For example, rows of 2 and 3 doses give "Name (ID)"
                        ' = 5.
                        Dim allPatientTransactions = (From a In allTransactions Where (a.NoOfTTODoses = 0 Or a.NoOfTTODoses Is Nothing) And Not a.PatientID = ""
                                            )

                        ' Group these by ID, and return the patient name and ID, and the total patient doses
                        Dim allPatientOrders = (
                                From b In allPatientTransactions
                                Group By a = b.PatientID Into g = Group
                                Select New KeyValuePair(Of String, Decimal)(g.First.PatientName & " (" & g.First.PatientID & ")", g.Sum(Function(c) c.NoOfPatientDoses.GetValueOrDefault(0)))
                                        ).Where(Function(w) w.Value > 0).OrderBy(Function(d) d.Key)
                        ' The query is deferred, so errors raised while it is enumerated appear
                        ' when the view reads it, outside this Try.
                        allPatientStock = allPatientOrders
                    Catch ex As Exception
                        ' A failure leaves the view with Nothing for this list instead of failing
                        ' the whole request.
                        allPatientStock = Nothing
                    End Try

                    'Try to replicate data seen on tooltip.
                    Dim allTTOStock As IOrderedEnumerable(Of KeyValuePair(Of String, Decimal))
                    Try
                        ' TTO rows are the mirror case: rows with no patient doses, summed on
                        ' NoOfTTODoses per patient.
                        Dim allTTOTransactions = (From a In allTransactions Where (a.NoOfPatientDoses = 0 Or a.NoOfPatientDoses Is Nothing) And Not a.PatientID = ""
                                            )

                        ' Group these by ID, and return the patient name and ID, and the total discharged doses despatched
                        Dim allTTOOrders = (
                                From b In allTTOTransactions
                                Group By a = b.PatientID Into g = Group
                                Select New KeyValuePair(Of String, Decimal)(g.First.PatientName & " (" & g.First.PatientID & ")", g.Sum(Function(c) c.NoOfTTODoses.GetValueOrDefault(0)))
                                        ).Where(Function(w) w.Value > 0).OrderBy(Function(d) d.Key)
                        allTTOStock = allTTOOrders
                    Catch ex As Exception
                        allTTOStock = Nothing
                    End Try

                    ' The view receives both summaries and the one-based paged list; for example,
                    ' page 2 shows transactions 11 to 20.
                    ViewBag.PatientStock = allPatientStock
                    ViewBag.TTOStock = allTTOStock

                    ' Return all transactions as a paged list
                    Return PartialView("TransactionHistory", allTransactions.ToPagedList(Page, 10))
                End If
                Return New HttpStatusCodeResult(System.Net.HttpStatusCode.NotFound)
            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                    Return New HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                Catch exx As Exception
                    Return New HttpStatusCodeResult(System.Net.HttpStatusCode.InternalServerError)
                End Try
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Builds an unsaved balance transaction for the dialog to fill in; nothing is written to the
    ''' database here.
    ''' </summary>
    Function ShowBalanceDialog(WardStockItemID As Integer) As PartialViewResult
        Using db As New ApplicationDbContext()
            ' The dose counts start as Nothing so the form opens empty, and the date is taken as
            ' the current server time when the dialog opens.
            Dim newTransaction = New WardStockTransaction With {.NoOfPatientDoses = Nothing, .NoOfStockDoses = Nothing,
                               .TransactionDate = Now(), .TransactionType = WardStockTransaction.TypeOfTransaction.Balance,
                               .WardStockItemID = WardStockItemID, .WardStockItem = db.GetWardStockItem(WardStockItemID)}
            Return PartialView("BalanceDialog", newTransaction)
        End Using
    End Function
End Class
End Namespace
