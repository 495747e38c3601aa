' Partial controller members that check ward stock levels and answer JSON lookups for users,
' patients and suppliers. The two private stock helpers each open their own ApplicationDbContext,
' total dose columns, and return a sentinel value after raising any exception through Elmah. The
' public actions return JSON that GET requests may read. UserSearch and PatientSearch return
' Nothing for an empty query, and CanSelfWitness returns false on error. The CDPATID app setting,
' read on each patient search, picks local or national identifiers for both the lookup and the
' returned key.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Entity
Imports System.Linq
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.Owin
Imports System.Security.Claims
Imports Microsoft.Owin.Security
Imports PTSModels
Imports Elmah
Imports Rotativa
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Data.Entity.Core.Objects
Imports System.Configuration
Imports PTSPatientLookup
Namespace Controllers
    Partial Public Class WardStockController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Returns the stock left after removing noToRemove. Patient's own and TTO stock use the
        ''' sum of the matching dose column over that item's transactions for the patient, and ward
        ''' stock uses the item's NoOfStockDoses. A negative result means too little stock, and -1
        ''' is also returned when an exception is caught.
        ''' </summary>
        Private Function CheckStock(WardStockItemID As Integer, noToRemove As Decimal, StockType As TypeOfStock, Optional PatientID As String = "") As Decimal
            Dim res As Decimal

            Using db As New ApplicationDbContext

                Try
                    Dim StockRemaining As Decimal = 0

                    Select Case StockType
                        Case TypeOfStock.PatientsOwn
                            StockRemaining = db.WardStockTransactions.Where(Function(p) (p.WardStockItemID = WardStockItemID) And (p.PatientID = PatientID)).Sum(Function(p) p.NoOfPatientDoses)
                            If IsNothing(StockRemaining) Then
                                StockRemaining = 0
                            End If

                        Case TypeOfStock.TTOMedication
                            StockRemaining += db.WardStockTransactions.Where(Function(p) (p.WardStockItemID = WardStockItemID) And (p.PatientID = PatientID)).Sum(Function(p) p.NoOfTTODoses)
                            If IsNothing(StockRemaining) Then
                                StockRemaining = 0
                            End If

                        Case TypeOfStock.Ward
                            ' Ward stock is not held per patient, so PatientID plays no part and
                            ' the item's stored dose count is used directly.
                            StockRemaining += db.WardStockItems.Where(Function(s) s.WardStockItemID = WardStockItemID).Select(Function(s) s.NoOfStockDoses).FirstOrDefault
                            If IsNothing(StockRemaining) Then
                                StockRemaining = 0
                            End If

                    End Select

                    ' The sign of noToRemove is ignored. With 10 available, both 3 and -3 give 7.
                    StockRemaining -= Math.Abs(noToRemove)


                    res = StockRemaining

                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        res = -1
                    Catch exi As Exception
                        res = -1
                    End Try
                End Try
            End Using

            Return res
        End Function
        ''' <summary>
        ''' Zero or positive Doses are additions and pass through unchanged. A negative Doses is a
        ''' removal, capped at what the patient holds. For example, with 5 available and Doses -8,
        ''' dtemp is -3 and the result is -5. With 10 available and Doses -4, the result is -4. An
        ''' exception gives 0.
        ''' </summary>
        Private Function CalcPatientDoses(WardStockItemID As Integer, Doses As Decimal, PatientID As String, StockType As TypeOfStock) As Decimal
            Dim DosesAvailable As Decimal

            Using db As New ApplicationDbContext

                Try

                    If Doses >= 0 Then
                        Return Doses
                    End If

                    ' Each sum excludes rows that carry doses of the other type. Any other stock
                    ' type leaves DosesAvailable at 0, so a removal such as -3 becomes 0.
                    If StockType = TypeOfStock.PatientsOwn Then
                        DosesAvailable = db.WardStockTransactions.Where(Function(d) d.WardStockItemID = WardStockItemID And d.PatientID = PatientID And (d.NoOfTTODoses = 0 Or d.NoOfTTODoses.HasValue = False)).Sum(Function(d) d.NoOfPatientDoses)
                    ElseIf StockType = TypeOfStock.TTOMedication Then
                        DosesAvailable = db.WardStockTransactions.Where(Function(d) d.WardStockItemID = WardStockItemID And d.PatientID = PatientID And (d.NoOfPatientDoses = 0 Or d.NoOfPatientDoses.HasValue = False)).Sum(Function(d) d.NoOfTTODoses)
                    End If

                    Dim dtemp As Decimal = DosesAvailable + Doses

                    If dtemp >= 0 Then
                        Return Doses
                    Else
                        ' When dtemp is negative, this equals minus DosesAvailable, so the removal
                        ' never exceeds the available balance.
                        Return -(Math.Abs(Doses) - Math.Abs(dtemp))
                    End If
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return 0
                    Catch exi As Exception
                        Return 0
                    End Try
                End Try
            End Using
        End Function


        ''' <summary>
        ''' Passes the query and the permission name and values to SearchWardStockUsers and returns
        ''' the key/value pairs it yields.
        ''' </summary>
        Public Function UserSearch(q As String, permission As String, permissionValues As String()) As JsonResult
            Using db As New ApplicationDbContext
                Try
                    If q <> "" Then

                        Dim results As List(Of KeyValuePair(Of String, String))

                        results = db.SearchWardStockUsers(q, permission, permissionValues).ToList

                        Return Json(results, JsonRequestBehavior.AllowGet)
                    Else
                        Return Nothing
                    End If

                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return Nothing
                    Catch exi As Exception
                        Return Nothing
                    End Try
                End Try
            End Using
        End Function

        Public Function CanSelfWitness(userId As String, transactionType As WardStockTransaction.TypeOfTransaction) As JsonResult
            Using db As New ApplicationDbContext

                Try


                    ' The claim type is CD followed by the transaction type's enum name in upper
                    ' case, so each transaction type has its own witness claim.
                    Dim claimType As String = "CD" & transactionType.ToString.ToUpper()
                    Dim claimValue As String = db.GetUserClaimValue(db.GetUserDetails(userId, False), claimType)

                    ' Only the exact value SELF allows self-witnessing, and a missing claim or any
                    ' other value gives false.
                    Dim result As Integer = If(claimValue = "SELF", 1, 0)

                    Return Json(result <> 0, JsonRequestBehavior.AllowGet)
                Catch ex As Exception
                    ' Errors here are not logged, and the client simply sees false.
                    Return Json(False, JsonRequestBehavior.AllowGet)
                End Try

            End Using

        End Function

        Public Function PatientSearch(q As String) As JsonResult
            Using db As New ApplicationDbContext
                Dim results As New List(Of KeyValuePair(Of String, String))
                Try
                    If q <> "" Then
                        ' Only the first patient from the lookup is used. CDPATID set to LOCAL
                        ' searches by local ID, and any other value searches by national ID.
                        Dim pt As PatientViewModel = PatientLookup.GetPatientDetails(q, IIf(db.GetAppSetting("CDPATID") = "LOCAL", PatientLookup.PatientIdTypes.Local, PatientLookup.PatientIdTypes.National), Nothing, ConfigurationManager.ConnectionStrings("DefaultConnection").ConnectionString).Patients(0)
                        If Not IsNothing(pt) Then
                            ' A patient named Not Found is treated as no match and gets the same
                            ' empty response as a missing patient.
                            If pt.Forename = "Not" And pt.FamilyName = "Found" Then
                                Return Nothing
                            Else
                                ' The key is the identifier in the same scheme used for the
                                ' lookup, and the value is the full name and address joined by a
                                ' pipe.
                                Dim p As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)(IIf(db.GetAppSetting("CDPATID") = "LOCAL", pt.LocalID, pt.NationalID), pt.FullName + "|" + pt.Address)
                                results.Add(p)
                                Return Json(results, JsonRequestBehavior.AllowGet)
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If

                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return Nothing
                    Catch exi As Exception
                        Return Nothing
                    End Try
                End Try
            End Using
        End Function

        Public Function SupplierSearch(q As String) As JsonResult

            Try
                ' The query is passed on without an empty check. A failure is logged and answered
                ' with Nothing.
                Dim sp = PatientLookup.GetSupplierName(q)
                Return Json(sp, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                ErrorSignal.FromCurrentContext.Raise(ex)
                Return Nothing
            End Try

        End Function

    End Class
End Namespace
