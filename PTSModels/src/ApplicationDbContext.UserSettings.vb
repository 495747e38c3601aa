' Per-user lookups on the identity context. The QR setting comes from the user's default
' dispensary, and homepage views are filtered by tab style with one of them optionally marked as
' the default. Claim values can be read from either a signed-in claims identity or a stored user.
' The dispensaries and wards not yet linked to a user come back sorted by description. The methods
' share only the context's sets, and most catch failures and return Nothing.
Imports System.Data.Entity
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function GetUsingQRDefaultForUser(UserId As String) As Boolean
        ' If the user has no default dispensary, FirstOrDefault yields False, the Boolean default.
        Return (From u In Users
                From d In u.UserDispensaries
                Where u.Id = UserId And d.isDefault
                Select d.Dispensary.UseQRCodes).FirstOrDefault
    End Function

    Public Function GetUserViews(UserID As String, tabType() As HomepageTab.TabStyles, Optional defaultTab As Integer = -1) As List(Of UserView)
        ' The eager loads bring in the tab and the user's dispensaries, wards and claims with the
        ' views, and the tab-style filter then runs in memory.
        Dim results = UserViews.Where(Function(t) t.PTSUserID = UserID).OrderBy(Function(t) t.HomepageTabID).Include(Function(a) a.HomepageTab).Include(Function(b) b.PTSUser).Include(Function(c) c.PTSUser.UserDispensaries).Include(Function(d) d.PTSUser.UserWards).Include(Function(e) e.PTSUser.Claims).ToList

        ' The loop walks backwards so that RemoveAt does not shift entries that are still to be
        ' checked.
        For i As Integer = results.Count - 1 To 0 Step -1
            If Not tabType.Contains(results(i).HomepageTab.TabStyle) Then
                results.RemoveAt(i)
            End If
        Next

        ' With -1, the stored IsDefault values stay as loaded. Otherwise the view whose UserViewID
        ' matches becomes the only default, and if none matches, every view ends up False.
        If (defaultTab <> -1) Then
            For Each view In results
                If (view.UserViewID = defaultTab) Then
                    view.IsDefault = True
                Else
                    view.IsDefault = False
                End If
            Next
        End If
        Return results
    End Function

    Public Function GetUserClaimValue(User As ClaimsIdentity, ClaimType As String) As String
        Try
            ' If several claims share the type, the first one wins; if none match, the result is
            ' Nothing.
            Return (From c In User.Claims Where c.Type = ClaimType Select c.Value).FirstOrDefault
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    Public Function GetUserClaimValue(User As PTSUser, ClaimType As String) As String
        Try
            Return (From c In User.Claims Where c.ClaimType = ClaimType Select c.ClaimValue).FirstOrDefault
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    Public Function GetRemainingDispensariesForUser(UserId As String) As List(Of Dispensary)
        Try

            Dim results As List(Of Dispensary)
            ' The whole table is loaded so the user's links can be subtracted in memory.
            results = Dispensaries.ToList

            ''get the dispensaries set up for the user
            Dim ud As List(Of UserDispensary)
            ud = (From p In Users
                  From d In p.UserDispensaries
                  Where p.Id = UserId
                  Select d).ToList

            ''remove the users dispensaries
            If Not IsNothing(ud) Then
                ' For example, if the dispensaries are 1, 2 and 3 and the user is linked to 2, the
                ' result is 1 and 3, ordered by Description.
                results = (From dl In results
                           Where Not ud.Exists(Function(x) x.DispensaryId = dl.DispensaryID)).OrderBy(Function(y) y.Description).ToList
            End If
            Return results

        Catch ex As Exception

            ' Callers get Nothing rather than an empty list on failure, so they must check for it.
            Return Nothing
        End Try
    End Function

    Public Function GetRemainingWardsForUser(UserId As String) As List(Of Ward)
        Try
            Dim results As List(Of Ward)
            results = Wards.ToList

            ''get the wards set for the user
            Dim uw As List(Of UserWard)
            uw = (From p In Users
                  From w In p.UserWards
                  Where p.Id = UserId
                  Select w).ToList

            ''removed users wards
            If Not IsNothing(uw) Then
                ' This matches on WardId the same way the dispensary version does.
                results = (From wl In results
                           Where Not uw.Exists(Function(x) x.WardId = wl.WardID)).OrderBy(Function(y) y.Description).ToList
            End If
            Return results
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

End Class
