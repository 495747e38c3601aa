' Records one controlled-drug stock movement against a ward stock item and answers with a JSON
' object that has success and message fields. SaveTransaction stamps the time, turns line breaks
' in the reason notes into "<br/>" markers, loads the stock item, and asks checkUserAndWitness to
' approve the instigator and witness against a permission key built from the transaction type. A
' Select Case on the type then checks the dose counts and the patient, requisition or ward
' details, and zeroes the dose columns that do not apply. It then recomputes the item's totals
' from the stored transactions and adds the new row. One SaveChanges commits the pending changes,
' and any exception is logged through Elmah and returned as the message.
Imports PTSModels
Imports System.Data.Entity
Imports System.Web.Mvc
Imports Elmah

Namespace Controllers
Partial Public Class WardStockController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Request validation is turned off for this action, so posted fields that contain markup reach
    ''' model binding and the method instead of being refused by ASP.NET first.
    ''' </summary>
    <ValidateInput(False)> _
    <HttpPost()>
    Function SaveTransaction(ByVal WardStockTransaction As PTSModels.WardStockTransaction, ByVal userPassword As String, ByVal witnessPassword As String) As JsonResult

        ' The context lives for the whole call; every Return, including those inside the Catch
        ' blocks, leaves the Using block and disposes it.
        Using DB As New ApplicationDbContext

            ' Any exception from loading, checking, querying or saving is caught by the handler at
            ' the end, which logs it and turns it into a failed JSON response.
            Try
                ' The date is set on the server before anything else, so any TransactionDate
                ' posted by the client is overwritten.
                WardStockTransaction.TransactionDate = Date.Now
                '----------------------------------------------update the running total in the WardStockItem table-----------------------------------------
                Dim WSI = DB.GetWardStockItem(WardStockTransaction.WardStockItemID)

                ' The permission key is "CD" followed by the upper-cased enum name, so
                ' ReceiveWardStock gives "CDRECEIVEWARDSTOCK". Renaming an enum member changes its
                ' key, which must still match what checkUserAndWitness expects.
                Dim SOD As String = "CD" & WardStockTransaction.TransactionType.ToString.ToUpper
                ' Filled only through the checkRequisitionNumber call in the ReceiveWardStock
                ' case, and then sent as that case's failure message.
                Dim errorMessage As String = ""
                ' These three hold, for the current item, the sum of each dose column over the
                ' stored transactions; each case that recalculates adds the new row's own count to
                ' exactly one of them.
                Dim stockDosesRunningTotal As Decimal = 0
                Dim patientDosesRunningTotal As Decimal = 0
                Dim TTODosesRunningTotal As Decimal = 0

                ' Sent as the message of the success response.
                Dim auditNote As String = ""

                ' A failure while rewriting the notes is swallowed here, leaving the notes as they
                ' were, and the save carries on.
                Try
                    If Not IsNothing(WardStockTransaction.ReasonNotes) Then
                        ' CRLF pairs are replaced first, so each pair becomes one break. For
                        ' example, "a" CR LF "b" becomes "a<br/>b".
                        WardStockTransaction.ReasonNotes = WardStockTransaction.ReasonNotes.Replace(vbCrLf, "<br/>")
                        ' Runs after the CRLF pass, so only lone LF characters are left for this
                        ' replacement.
                        WardStockTransaction.ReasonNotes = WardStockTransaction.ReasonNotes.Replace(vbLf, "<br/>")
                        ' Lone CR characters become breaks too, so all three line-ending styles
                        ' end up as the same "<br/>" marker.
                        WardStockTransaction.ReasonNotes = WardStockTransaction.ReasonNotes.Replace(vbCr, "<br/>")
                    End If
                Catch ex As Exception
                End Try

                ' An unknown item ID stops the call before any permission check; nothing has been
                ' added to the context yet, so nothing is stored.
                If IsNothing(WSI) Then
                    Return Json(New With {.success = False, .message = "Unknown Stock Item."}, JsonRequestBehavior.AllowGet)
                End If

                'check user/witness status/appropriateness
                If SOD = "CDRECEIVETTOSTOCK" Then SOD = "CDRECEIVEPATIENTSTOCK"
                ' Like the line above, each TTO key is mapped to its patient-stock counterpart, so
                ' "CDAMENDTTOSTOCK" is checked as "CDAMENDPATIENTSTOCK" and TTO movements need the
                ' same rights as patient's own stock. Ward, supplier and balance types keep their
                ' own key.
                If SOD = "CDAMENDTTOSTOCK" Then SOD = "CDAMENDPATIENTSTOCK"
                If SOD = "CDDESTROYTTOSTOCK" Then SOD = "CDDESTROYPATIENTSTOCK"
                If SOD = "CDREMOVETTOSTOCK" Then SOD = "CDREMOVEPATIENTSTOCK"
                If SOD = "CDADMINISTERTTOSTOCK" Then SOD = "CDADMINISTERPATIENTSTOCK"

                ' The drug ID comes from the loaded item. The JsonResult is read late-bound
                ' through Data.success and Data.message below, so whatever object
                ' checkUserAndWitness puts in Data must expose both members.
                Dim ret As JsonResult = checkUserAndWitness(WSI.DrugID, SOD, WardStockTransaction.InstigatorID, userPassword, WardStockTransaction.WitnessID, witnessPassword)

                'if user/witness are okay, save the transaction
                If ret.Data.success = True Then
                    ' When the check's message reports a self-witnessed action, the instigator is
                    ' stored as the witness, replacing any witness ID sent by the client.
                    If ret.Data.message.contains("self witness") Then WardStockTransaction.WitnessID = WardStockTransaction.InstigatorID

                    ' Each case checks its own input, clears the fields that do not belong to that
                    ' kind of movement, recomputes totals and adds the row. A type with no
                    ' matching case adds nothing, yet still reaches SaveChanges and a success
                    ' reply.
                    Select Case WardStockTransaction.TransactionType
                        Case WardStockTransaction.TypeOfTransaction.AmendPatientStock, WardStockTransaction.TypeOfTransaction.DestroyPatientStock, WardStockTransaction.TypeOfTransaction.AdministerPatientStock, WardStockTransaction.TypeOfTransaction.RemovePatientStock
                            ' A count of zero is refused. A missing count makes this comparison
                            ' Nothing, which If treats as False, so it falls through to the Else
                            ' branch below and is refused there.
                            If WardStockTransaction.NoOfPatientDoses = 0 Then
                                Return Json(New With {.success = False, .message = "No. Of Patient Doses cannot be 0."}, JsonRequestBehavior.AllowGet)
                            End If

                            'validate Stock Levels (if necessary)
                            If WardStockTransaction.NoOfPatientDoses < 0 Then
                                ' Only reductions are checked against stock; the request is
                                ' refused when CheckStock returns a negative value for this item,
                                ' the patient-own stock type and this patient.
                                If CheckStock(WardStockTransaction.WardStockItemID, WardStockTransaction.NoOfPatientDoses, TypeOfStock.PatientsOwn, WardStockTransaction.PatientID) < 0 Then
                                    Return Json(New With {.success = False, .message = "Stock levels cannot be amended below zero."}, JsonRequestBehavior.AllowGet)
                                End If
                            End If

                            ' Patient-stock movements carry no requisition, so any posted number
                            ' is cleared.
                            WardStockTransaction.RequisitionNumber = ""

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            ' These sums and the one above read only rows already in the database,
                            ' so the new row is not in them. If(x, 0) counts a null column as
                            ' zero, and DefaultIfEmpty gives a zero sum for an item with no
                            ' transactions yet.
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            ' Only the patient column keeps a value for this kind of movement; the
                            ' other two are forced to zero so the row adds nothing to the ward or
                            ' TTO totals.
                            If WardStockTransaction.NoOfPatientDoses > 0 Then
                                WardStockTransaction.NoOfStockDoses = 0
                                WardStockTransaction.NoOfTTODoses = 0
                            Else
                                ' Reached by a negative or missing count. A missing count gives 0
                                ' and is refused just below; a count of -4 gives 4 and is stored
                                ' back as -4.
                                Dim val As Decimal = Math.Abs(WardStockTransaction.NoOfPatientDoses.GetValueOrDefault)
                                If val <= 0 Then
                                    Return Json(New With {.success = False, .message = "Stock levels cannot be amended below zero."}, JsonRequestBehavior.AllowGet)
                                End If
                                WardStockTransaction.NoOfPatientDoses = val * -1
                                WardStockTransaction.NoOfStockDoses = 0
                                WardStockTransaction.NoOfTTODoses = 0
                            End If

                            ' Worked example: stored patient rows of 10 and -3 sum to 7;
                            ' administering 2 doses (count -2) makes the new total 5.
                            patientDosesRunningTotal = patientDosesRunningTotal + WardStockTransaction.NoOfPatientDoses
                            ' The item's patient total is replaced by the recomputed sum; with 20
                            ' stock doses and 0 TTO doses stored, the example row's RunningTotal
                            ' becomes 20 + 5 + 0 = 25.
                            WSI.NoOfPatientDoses = patientDosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            ' The row is added only after every check in this case has passed, so
                            ' a refused request leaves nothing pending for SaveChanges.
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' Same flow as the patient-stock case, applied to the TTO dose column
                        ' instead.
                        Case WardStockTransaction.TypeOfTransaction.AmendTTOStock, WardStockTransaction.TypeOfTransaction.DestroyTTOStock, WardStockTransaction.TypeOfTransaction.AdministerTTOStock, WardStockTransaction.TypeOfTransaction.RemoveTTOStock
                            ' Zero is refused here; a missing count passes this test and is
                            ' refused in the Else branch below.
                            If WardStockTransaction.NoOfTTODoses = 0 Then
                                Return Json(New With {.success = False, .message = "No. Of STL/TTO Medication Doses cannot be 0."}, JsonRequestBehavior.AllowGet)
                            End If

                            'validate Stock Levels (if necessary)
                            If WardStockTransaction.NoOfTTODoses < 0 Then
                                ' Reductions are checked with the TTO medication stock type and
                                ' the patient on the transaction.
                                If CheckStock(WardStockTransaction.WardStockItemID, WardStockTransaction.NoOfTTODoses, TypeOfStock.TTOMedication, WardStockTransaction.PatientID) < 0 Then
                                    Return Json(New With {.success = False, .message = "Stock levels cannot be amended below zero."}, JsonRequestBehavior.AllowGet)
                                End If
                            End If

                            WardStockTransaction.RequisitionNumber = ""

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            ' Only the TTO column keeps a value; the stock and patient counts are
                            ' zeroed.
                            If WardStockTransaction.NoOfTTODoses > 0 Then
                                WardStockTransaction.NoOfStockDoses = 0
                                WardStockTransaction.NoOfPatientDoses = 0
                            Else
                                ' A count of -6 gives 6 and is stored as -6; a missing count gives
                                ' 0 and is refused.
                                Dim val As Decimal = Math.Abs(WardStockTransaction.NoOfTTODoses.GetValueOrDefault)
                                If val <= 0 Then
                                    Return Json(New With {.success = False, .message = "Stock levels cannot be amended below zero."}, JsonRequestBehavior.AllowGet)
                                End If
                                WardStockTransaction.NoOfTTODoses = val * -1
                                WardStockTransaction.NoOfStockDoses = 0
                                WardStockTransaction.NoOfPatientDoses = 0
                            End If

                            ' Example: stored TTO rows summing to 12 and a removal of -5 give a
                            ' new item TTO total of 7.
                            TTODosesRunningTotal = TTODosesRunningTotal + WardStockTransaction.NoOfTTODoses
                            WSI.NoOfTTODoses = TTODosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            ' The RunningTotal set above combines all three columns after this
                            ' movement.
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' Ward-stock movements change only the stock column; unlike the two cases
                        ' above, a zero count is allowed for AmendWardStock.
                        Case WardStockTransaction.TypeOfTransaction.AmendWardStock, WardStockTransaction.TypeOfTransaction.DestroyWardStock, WardStockTransaction.TypeOfTransaction.AdministerWardStock, WardStockTransaction.TypeOfTransaction.RemoveWardStock
                            'validate Stock Levels (if necessary)
                            If WardStockTransaction.NoOfStockDoses = 0 Then
                                ' For AmendWardStock a zero or missing count passes, is added as 0
                                ' through GetValueOrDefault below, and leaves the ward total
                                ' unchanged.
                                If Not WardStockTransaction.TransactionType = WardStockTransaction.TypeOfTransaction.AmendWardStock Then
                                    Return Json(New With {.success = False, .message = "No. Of Stock Doses cannot be 0."}, JsonRequestBehavior.AllowGet)
                                End If
                            End If
                            If WardStockTransaction.NoOfStockDoses < 0 Then
                                ' Ward stock has no patient, so an empty patient ID is passed to
                                ' the stock check.
                                If CheckStock(WardStockTransaction.WardStockItemID, WardStockTransaction.NoOfStockDoses, TypeOfStock.Ward, "") < 0 Then
                                    Return Json(New With {.success = False, .message = "Stock levels cannot be amended below zero."}, JsonRequestBehavior.AllowGet)
                                End If
                            End If

                            ' Only AdministerWardStock keeps patient details. Other ward-stock
                            ' movements are stored without a patient.
                            If Not WardStockTransaction.TransactionType = WardStockTransaction.TypeOfTransaction.AdministerWardStock Then
                                WardStockTransaction.PatientID = ""
                                WardStockTransaction.PatientName = ""
                            End If
                            ' The patient and TTO counts are zeroed so this row adds to the ward
                            ' total only.
                            WardStockTransaction.NoOfPatientDoses = 0
                            WardStockTransaction.NoOfTTODoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            ' Here the new count is added to the stock sum straight away; a count
                            ' of -3 against stored stock rows summing to 40 gives 37.
                            stockDosesRunningTotal = stockDosesRunningTotal + WardStockTransaction.NoOfStockDoses.GetValueOrDefault
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            ' The item's stock total is replaced with the recomputed sum rather
                            ' than adjusted by the new count alone, so it matches the stored rows
                            ' plus this one.
                            WSI.NoOfStockDoses = stockDosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' A balance row records a total at a point in time and moves no stock.
                        Case WardStockTransaction.TypeOfTransaction.Balance
                            WardStockTransaction.PatientID = ""
                            WardStockTransaction.PatientName = ""
                            ' The counts are set to Nothing rather than 0; later sums use If(x,
                            ' 0), so balance rows add nothing to any total. The prescription link
                            ' is cleared the same way.
                            WardStockTransaction.NoOfPatientDoses = Nothing
                            WardStockTransaction.NoOfStockDoses = Nothing
                            WardStockTransaction.NoOfTTODoses = Nothing
                            WardStockTransaction.PrescriptionID = Nothing

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = WSI.NoOfPatientDoses + WSI.NoOfStockDoses + WSI.NoOfTTODoses
                            ' The RunningTotal above is read from the item's three stored totals
                            ' instead of summing the transaction table, and the item itself is not
                            ' changed.
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' Receiving patient stock needs a positive patient count, a patient ID and
                        ' a patient name.
                        Case WardStockTransaction.TypeOfTransaction.ReceivePatientStock
                            ' VB's = treats a Nothing string as equal to "", so a missing patient
                            ' ID is refused as well as an empty one. A missing count gives 0
                            ' through GetValueOrDefault and is refused.
                            If WardStockTransaction.NoOfPatientDoses.GetValueOrDefault <= 0 Or WardStockTransaction.PatientID = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Patient Information."}, JsonRequestBehavior.AllowGet)
                            End If
                            ' Repeats the ID test and adds the name test, with the same message.
                            If WardStockTransaction.PatientID = "" Or WardStockTransaction.PatientName = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Patient Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            WardStockTransaction.RequisitionNumber = ""

                            ' The stock and TTO columns are zeroed so the receipt adds only to
                            ' patient stock.
                            WardStockTransaction.NoOfStockDoses = 0
                            WardStockTransaction.NoOfTTODoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            ' The count is known to be positive here; stored patient rows summing
                            ' to 7 plus a receipt of 14 give 21.
                            patientDosesRunningTotal = patientDosesRunningTotal + WardStockTransaction.NoOfPatientDoses
                            WSI.NoOfPatientDoses = patientDosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' Mirrors ReceivePatientStock for the TTO column: a positive count, a
                        ' patient ID and a patient name are required.
                        Case WardStockTransaction.TypeOfTransaction.ReceiveTTOStock
                            If WardStockTransaction.NoOfTTODoses.GetValueOrDefault <= 0 Or WardStockTransaction.PatientID = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Patient Information."}, JsonRequestBehavior.AllowGet)
                            End If
                            If WardStockTransaction.PatientID = "" Or WardStockTransaction.PatientName = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Patient Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            WardStockTransaction.RequisitionNumber = ""

                            ' Only the TTO column keeps a value.
                            WardStockTransaction.NoOfStockDoses = 0
                            WardStockTransaction.NoOfPatientDoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            ' Example: no stored TTO doses plus a receipt of 28 give an item TTO
                            ' total of 28.
                            TTODosesRunningTotal = TTODosesRunningTotal + WardStockTransaction.NoOfTTODoses
                            WSI.NoOfTTODoses = TTODosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' A ward-stock receipt needs a positive count and a non-empty requisition
                        ' number, and must then pass checkRequisitionNumber.
                        Case WardStockTransaction.TypeOfTransaction.ReceiveWardStock
                            If WardStockTransaction.NoOfStockDoses.GetValueOrDefault <= 0 Or WardStockTransaction.RequisitionNumber = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                            End If
                            ' checkRequisitionNumber is given the item, the transaction and
                            ' errorMessage, which starts empty; on False that message is returned
                            ' as the failure text.
                            If Not checkRequisitionNumber(WSI, WardStockTransaction, errorMessage) Then
                                Return Json(New With {.success = False, .message = errorMessage}, JsonRequestBehavior.AllowGet)
                            End If

                            ' Receipts into ward stock carry no patient.
                            WardStockTransaction.PatientID = ""
                            WardStockTransaction.PatientName = ""

                            WardStockTransaction.NoOfPatientDoses = 0
                            WardStockTransaction.NoOfTTODoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            ' Example: stored stock rows summing to 37 plus a receipt of 50 give
                            ' 87, which becomes the item's stock total.
                            stockDosesRunningTotal = stockDosesRunningTotal + WardStockTransaction.NoOfStockDoses.GetValueOrDefault
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            'update WardStockTransaction record
                            WSI.NoOfStockDoses = stockDosesRunningTotal
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        Case WardStockTransaction.TypeOfTransaction.ReceiveSupplierStock
                            ' Supplier receipts also require a supplier. The dose count must be
                            ' positive, and it is added to the ward total as given.
                            If WardStockTransaction.NoOfStockDoses.GetValueOrDefault <= 0 Or WardStockTransaction.RequisitionNumber = "" Or WardStockTransaction.Supplier = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            ' As with ward receipts, patient fields and the patient and TTO counts
                            ' are cleared.
                            WardStockTransaction.PatientID = ""
                            WardStockTransaction.PatientName = ""

                            WardStockTransaction.NoOfPatientDoses = 0
                            WardStockTransaction.NoOfTTODoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            ' Example: a stock sum of 87 plus a supplier delivery of 100 gives
                            ' 187.
                            stockDosesRunningTotal = stockDosesRunningTotal + WardStockTransaction.NoOfStockDoses.GetValueOrDefault
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            'update WardStockTransaction record
                            WSI.NoOfStockDoses = stockDosesRunningTotal
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        ' Stock received from another ward needs a positive stock count and a
                        ' source ward.
                        Case WardStockTransaction.TypeOfTransaction.ReceiveFromWard
                            ' A missing count makes this test Nothing, treated as False, so it
                            ' goes to the Else and is refused.
                            If WardStockTransaction.NoOfStockDoses > 0 Then
                                ' Or evaluates both sides: a ward ID of 0 is refused, and for a
                                ' missing ID the first test is Nothing while IsNothing is True, so
                                ' the whole test is True and it is refused too.
                                If WardStockTransaction.WardID = 0 Or IsNothing(WardStockTransaction.WardID) Then
                                    Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                                End If
                            Else
                                Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            ' The receipt is ward stock, so patient fields and the patient and TTO
                            ' counts are cleared.
                            WardStockTransaction.PatientID = ""
                            WardStockTransaction.PatientName = ""

                            WardStockTransaction.NoOfPatientDoses = 0
                            WardStockTransaction.NoOfTTODoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            ' The receipt is added to the stock sum only; the patient and TTO sums
                            ' are read unchanged.
                            stockDosesRunningTotal = stockDosesRunningTotal + WardStockTransaction.NoOfStockDoses.GetValueOrDefault
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            WSI.NoOfStockDoses = stockDosesRunningTotal

                            'update WardStockTransaction record
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                        Case WardStockTransaction.TypeOfTransaction.ReceivePatientStockFromWard
                            ' A receipt from a ward needs a patient, positive stock doses and a ward. The
                            ' dose count is added to the ward stock total as given.
                            If WardStockTransaction.PatientID <> "" Then
                                ' Reached only with a patient ID present; a zero, negative or
                                ' missing count is refused, as is a missing or zero ward.
                                If WardStockTransaction.NoOfStockDoses > 0 Then
                                    If WardStockTransaction.WardID = 0 Or IsNothing(WardStockTransaction.WardID) Then
                                        Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                                    End If
                                Else
                                    Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                                End If
                            Else
                                Return Json(New With {.success = False, .message = "Incomplete Stock Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            ' The ID test repeats what the block above already ensured; the name
                            ' test is new.
                            If WardStockTransaction.PatientID = "" Or WardStockTransaction.PatientName = "" Then
                                Return Json(New With {.success = False, .message = "Incomplete Patient Information."}, JsonRequestBehavior.AllowGet)
                            End If

                            ' Unlike ReceiveFromWard, patient details stay on the row, while the
                            ' requisition number is cleared.
                            WardStockTransaction.RequisitionNumber = ""

                            ' The TTO and patient counts are zeroed, so although the row names a
                            ' patient its doses go to the ward stock total.
                            WardStockTransaction.NoOfTTODoses = 0
                            WardStockTransaction.NoOfPatientDoses = 0

                            'update RunningTotals in WardStockItem table
                            stockDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                      Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                      Select If(t.NoOfStockDoses, 0)).DefaultIfEmpty.Sum
                            stockDosesRunningTotal = stockDosesRunningTotal + WardStockTransaction.NoOfStockDoses.GetValueOrDefault
                            patientDosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                        Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                        Select If(t.NoOfPatientDoses, 0)).DefaultIfEmpty.Sum
                            TTODosesRunningTotal = (From t As PTSModels.WardStockTransaction In DB.WardStockTransactions
                                                    Where t.WardStockItemID = WardStockTransaction.WardStockItemID
                                                    Select If(t.NoOfTTODoses, 0)).DefaultIfEmpty.Sum

                            'update WardStockTransaction record
                            WSI.NoOfStockDoses = stockDosesRunningTotal
                            WardStockTransaction.RunningTotal = stockDosesRunningTotal + patientDosesRunningTotal + TTODosesRunningTotal
                            DB.WardStockTransactions.Add(WardStockTransaction)

                    End Select

                    'save changes
                    DB.SaveChanges()

                    ' Reached only when no case returned early. Every refusal above returns before
                    ' SaveChanges, so nothing is stored for it.
                    Return Json(New With {.success = True, .message = auditNote}, JsonRequestBehavior.AllowGet)
                Else
                    ' A failed permission check returns its own message and nothing is saved.
                    Return Json(New With {.success = False, .message = ret.Data.message}, JsonRequestBehavior.AllowGet)
                End If

            Catch ex As Exception
                Try
                    ' The exception is logged through Elmah's error signal for the current
                    ' request.
                    Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    ' The exception text itself is returned to the caller as the message.
                    Return Json(New With {.success = False, .message = ex.Message}, JsonRequestBehavior.AllowGet)
                Catch ex2 As Exception
                    ' If logging fails, the original exception's message is still returned, not
                    ' the logging error.
                    Return Json(New With {.success = False, .message = ex.Message}, JsonRequestBehavior.AllowGet)
                End Try
            End Try

        End Using

    End Function

End Class
End Namespace
