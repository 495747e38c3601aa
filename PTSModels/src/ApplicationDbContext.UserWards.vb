' Picks the wards a user may see: template users get every ward with its stock list loaded,
' dispensary staff get wards reached through their dispensaries, and other users get wards
' assigned to them directly.
Imports System.Security.Claims
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel.DataAnnotations

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' The optional flag defaults to False, so callers get all permitted wards unless they ask for
    ''' wards that have a stock list.
    ''' </summary>
    Private Function GetWardsForUser(UserID As String, Optional wardsWithStockListOnly As Boolean = False) As IEnumerable(Of Ward)
        Dim user = GetUserDetails(UserID, False)
        Dim wardList As IEnumerable(Of Ward)

        If user.IsTemplate Then
            ' Template users skip all filtering; only this branch orders by description and
            ' returns tracked entities.
            wardList = Wards.OrderBy(Function(w) w.Description).Include(Function(a) a.WardStockList).ToList()
        Else
            ' Discards the context's SQL log output, and this stays set after the call.
            Database.Log = Sub(s) Return

            If GetUserClaimValue(user, "DISPENSARYSTAFF") Then
                If wardsWithStockListOnly Then
                    Dim query = From d In UserDispensaries
                                From w In d.Dispensary.Wards
                                Where d.PTSUserId = UserID And
                                            w.Ward.WardStockList.Any() = True
                    ' Distinct stops a ward linked to several of the user's dispensaries from
                    ' appearing once per dispensary.
                    wardList = query.Select(Function(a) a.w.Ward).Distinct().AsNoTracking().ToList()
                Else
                    Dim query = From d In UserDispensaries
                                From w In d.Dispensary.Wards
                                Where d.PTSUserId = UserID

                    wardList = query.Select(Function(a) a.w.Ward).Distinct().AsNoTracking().ToList()
                End If

            Else

                If wardsWithStockListOnly Then
                    Dim query = From u In UserWards
                                Where u.PTSUserId = UserID And u.Ward.WardStockList.Any() = True
                    wardList = query.Select(Function(u) u.Ward).Distinct.AsNoTracking().ToList()
                Else
                    Dim query = From u In UserWards
                                Where u.PTSUserId = UserID
                    wardList = query.Select(Function(u) u.Ward).Distinct.AsNoTracking().ToList()
                End If


            End If
        End If

        Return wardList
    End Function


End Class
