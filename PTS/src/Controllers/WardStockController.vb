Imports System.Data.Entity
Imports System.Net
Imports System.Web.Mvc
Imports Elmah
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers
    Partial Public Class WardStockController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Manages a ward's or dispensary's stock list: printing it, showing a form to add items,
        ''' adding one item and deleting one. Each action opens its own ApplicationDbContext, loads
        ''' the current user, returns 400 when the CDLICKEY app setting converts to False, and then
        ''' checks the user's WARDSTOCKLIST claim. Printing is refused only for the value NONE,
        ''' while both Create actions and Delete require ADMIN and otherwise return 401. The POST
        ''' actions report results only through status codes. In PrintStockList, POST Create and
        ''' Delete, exceptions are sent to Elmah and answered with 500.
        ''' </summary>
        Function PrintStockList(WardOrDispensaryID As Integer, isDispensary As Boolean) As ActionResult
            Using PTSdb = New ApplicationDbContext
                Dim currentUser = PTSdb.GetUserDetails(User.Identity.GetUserId, False)
                Dim wardsStockList As New List(Of Integer)
                Try
                    ' The single ID is wrapped in a list because GetWardStockListForUser takes
                    ' separate ward and dispensary ID lists.
                    wardsStockList.Add(WardOrDispensaryID)

                    If Not CBool(PTSdb.GetAppSetting("CDLICKEY")) Then
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    End If


                    If PTSdb.GetUserClaimValue(currentUser, "WARDSTOCKLIST") = "NONE" Then
                        Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
                    End If

                    Dim wslist As List(Of WardStockItem)
                    ' isDispensary chooses which argument slot gets the list, and the other gets
                    ' Nothing. For example, ID 7 with isDispensary True passes Nothing for wards
                    ' and {7} for dispensaries.
                    If isDispensary Then
                        wslist = PTSdb.GetWardStockListForUser(currentUser, Nothing, wardsStockList, False, "")
                    Else
                        wslist = PTSdb.GetWardStockListForUser(currentUser, wardsStockList, Nothing, False, "")
                    End If
                    ' The company name is passed in ViewBag for the StockList view to print
                    ' alongside the items.
                    ViewBag.companyname = PTSdb.GetAppSetting("COMPANY")
                    Return View("StockList", wslist)

                Catch ex As Exception
                    ' The inner Try means that a failure while signalling Elmah still ends in the
                    ' same 500, so no exception leaves the action.
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    Catch ex1 As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Has no Try block, so an exception here is not caught by this action. When wardIDs is
        ''' Nothing, every ward or dispensary from the user's list is offered; otherwise only those
        ''' whose IDs are in wardIDs.
        ''' </summary>
        Function Create(Optional wardIDs As List(Of Integer) = Nothing, Optional isDispensaries As Boolean = False) As ActionResult
            Using PTSdb As New ApplicationDbContext
                Dim currentUser = PTSdb.GetUserDetails(User.Identity.GetUserId, False)
                If Not CBool(PTSdb.GetAppSetting("CDLICKEY")) Then
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                If PTSdb.GetUserClaimValue(currentUser, "WARDSTOCKLIST") <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
                End If

                If isDispensaries Then
                    Dim dispensaryList As List(Of Dispensary)
                    If IsNothing(wardIDs) Then
                        dispensaryList = PTSdb.GetDispensaryListForUser(currentUser.Id)
                    Else
                        ' The filter runs in memory over the user's own dispensaries, so requested
                        ' IDs the user lacks are dropped without error. For example, wardIDs {3,
                        ' 9} against user dispensaries 3 and 5 yields only dispensary 3.
                        dispensaryList = PTSdb.GetDispensaryListForUser(currentUser.Id).Where(Function(d) wardIDs.Contains(d.DispensaryID)).ToList
                    End If
                    ViewBag.userDispensaryList = dispensaryList
                Else
                    Dim wardList As List(Of Ward)
                    If IsNothing(wardIDs) Then
                        ' The second argument is True only on this unfiltered path and False when
                        ' filtering by wardIDs.
                        wardList = PTSdb.GetWardListForUser(currentUser.Id, True)
                    Else
                        wardList = PTSdb.GetWardListForUser(currentUser.Id, False).Where(Function(w) wardIDs.Contains(w.WardID)).ToList
                    End If

                    ViewBag.userWardList = wardList
                End If

                Return PartialView()
            End Using
        End Function

        <HttpPost>
        Function Create(WardStockItem As WardStockItem) As ActionResult
            Using ptsDb As New ApplicationDbContext
                Try
                    Dim CurrentUser = ptsDB.GetUserDetails(User.Identity.GetUserId, False)
                    If Not CBool(ptsDB.GetAppSetting("CDLICKEY")) Then
                        Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                    End If
                    If ptsDB.GetUserClaimValue(CurrentUser, "WARDSTOCKLIST") <> "ADMIN" Then
                        Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
                    End If

                    ' A WardID of Nothing sends the item down the dispensary branch. The duplicate
                    ' check matches DrugID plus the owning ward or dispensary, so each drug
                    ' appears at most once per owner, and a repeat gets 403 rather than a second
                    ' row.
                    If Not IsNothing(WardStockItem.WardID) Then
                        If ptsDB.WardStockItems.Where(Function(d) d.DrugID = WardStockItem.DrugID And d.WardID = WardStockItem.WardID).Count > 0 Then
                            Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                        End If
                    Else
                        If ptsDB.WardStockItems.Where(Function(d) d.DrugID = WardStockItem.DrugID And d.DispensaryID = WardStockItem.DispensaryID).Count > 0 Then
                            Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                        End If
                    End If

                    ' The item is inserted only after the setting, claim and duplicate checks
                    ' pass, and success returns a bare 200.
                    ptsDB.WardStockItems.Add(WardStockItem)
                    ptsDB.SaveChanges()
                    Return New HttpStatusCodeResult(HttpStatusCode.OK)
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    Catch ex1 As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                End Try


            End Using


        End Function

        <HttpPost>
        Function Delete(WardStockItemId As Integer) As ActionResult
            Using PTSdb = New PTSModels.ApplicationDbContext
                Try
                    Dim CurrentUser = PTSdb.GetUserDetails(User.Identity.GetUserId, False)
                ' The item is fetched before the setting and claim checks, but it is only used
                ' after both have passed.
                Dim x As WardStockItem = PTSdb.GetWardStockItem(WardStockItemId)
                If Not CBool(PTSdb.GetAppSetting("CDLICKEY")) Then
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If
                If PTSdb.GetUserClaimValue(CurrentUser, "WARDSTOCKLIST") <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Unauthorized)
                End If

                ' An unknown ID returns 400, the same code as a failed CDLICKEY check, so callers
                ' cannot tell the two cases apart from the status alone.
                If IsNothing(x) Then
                    Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
                End If

                ' Items with any recorded transactions are kept and answered with 403, so only
                ' unused items can be removed.
                If x.NoOfTransactions > 0 Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                    PTSdb.WardStockItems.Remove(x)
                    PTSdb.SaveChanges()
                    Return New HttpStatusCodeResult(HttpStatusCode.OK)
                Catch ex As Exception
                    Try
                        ErrorSignal.FromCurrentContext.Raise(ex)
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    Catch ex1 As Exception
                        Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
                    End Try
                End Try

            End Using


        End Function

    End Class
End Namespace
