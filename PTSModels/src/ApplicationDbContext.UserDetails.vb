' Loads one user account from the Identity users set, eagerly pulling the related data needed to
' show or edit it, then re-sorts its claims. The query is chosen by two things: whether the ID
' starts with "TEMPLATE", and whether audit history was asked for. Template accounts get a lighter
' set of includes.
#Region "Imports"
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.SqlServer
#End Region

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSModels.PTSUser)

    ''' <summary>
    ''' Returns Nothing when no matching account exists. Any exception raised while loading is
    ''' passed on to the caller.
    ''' </summary>
    Public Function GetUserDetails(UserId As String, Optional loadUserAudits As Boolean = False) As PTSModels.PTSUser
        Dim user As PTSModels.PTSUser
        Try
            ' An ID whose first eight characters are "TEMPLATE" is matched only against template
            ' accounts, loading just claims, views and their homepage tabs. Any other ID is
            ' matched only against non-template accounts.
            If Left(UserId, 8) = "TEMPLATE" Then
                user = Users.Where(Function(u) u.Id = UserId And u.IsTemplate = True).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(c) c.UserViews.Select(Function(d) d.HomepageTab)).FirstOrDefault
            Else
                ' The two non-template queries are identical apart from the UserAudits include,
                ' which is added only when the caller asks for it.
                If loadUserAudits = True Then
                    user = Users.Where(Function(u) u.Id = UserId And u.IsTemplate = False).Include(Function(l) l.Logins).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(b) b.UserViews.Select(Function(h) h.HomepageTab)).Include(Function(h) h.UserAudits).Include(Function(c) c.UserDispensaries).Include(Function(e) e.UserDispensaries.Select(Function(f) f.Dispensary)).Include(Function(d) d.UserWards).Include(Function(g) g.UserWards.Select(Function(w) w.Ward)).Include(Function(h) h.JobRole).Include(Function(i) i.PasswordHistory).FirstOrDefault
                Else
                    user = Users.Where(Function(u) u.Id = UserId And u.IsTemplate = False).Include(Function(l) l.Logins).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(b) b.UserViews.Select(Function(h) h.HomepageTab)).Include(Function(c) c.UserDispensaries).Include(Function(e) e.UserDispensaries.Select(Function(f) f.Dispensary)).Include(Function(d) d.UserWards).Include(Function(g) g.UserWards.Select(Function(w) w.Ward)).Include(Function(h) h.JobRole).Include(Function(i) i.PasswordHistory).FirstOrDefault
                End If
            End If

            If Not IsNothing(user) AndAlso Not IsNothing(user.Claims) Then
                ' ToList materialises the sorted copy before Clear. A deferred OrderBy over the
                ' same collection would otherwise enumerate it after it had been emptied.
                Dim lClaims As List(Of Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim) = user.Claims.OrderBy(Function(a) a.ClaimType).ToList
                ' Clearing and re-adding leaves the collection enumerating in ClaimType order, for
                ' example "Role" then "Admin" becomes "Admin" then "Role".
                user.Claims.Clear()
                For Each claim As Microsoft.AspNet.Identity.EntityFramework.IdentityUserClaim In lClaims
                    user.Claims.Add(claim)
                Next
            End If

            Return user
        Catch ex As Exception
            ' Throw with no argument keeps the original stack trace.
            Throw
        End Try
    End Function

End Class
