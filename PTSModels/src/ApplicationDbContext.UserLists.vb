' Extends the Identity database context with two per-user queries. The first loads every homepage
' tab and drops those already in the user's views, using HomepageTabStyleComparer for the match.
' It then sorts the rest by description and strips the temporary report styles. The second loads
' non-template users sorted by name, with their claims, views, dispensaries, wards, job role and
' logins eagerly included, and can hide locked-out accounts.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function GetRemainingHomepageTabsForUser(UserId As String) As List(Of HomepageTab)

        Try

            Dim projectedTabs As List(Of HomepageTab) = HomepageTabs.ToList

            ' Yields the tab entries held in the given user's UserViews; an unknown id gives an
            ' empty list, so every tab stays available.
            Dim userViewList = (From p In Users, u In p.UserViews
                      Where p.Id = UserId
                      Select u).ToList

            Dim userAllowedTabs As List(Of HomepageTab)

            If userViewList Is Nothing Then
                userAllowedTabs = projectedTabs
            Else
                ' Contains with a comparer runs in memory, comparing each tab against every view
                ' the user holds.
                userAllowedTabs = projectedTabs.Where(Function(x) Not userViewList.Contains(d:=x, comparer:=New HomepageTabStyleComparer)).OrderBy(Function(y) y.Description).ToList

            End If

            'these are temp ones which shouldnt count for the limit

            'TempActivityReport
            'TempCDReport
            'TempReport

            Dim removedTabStyles() As HomepageTab.TabStyles = {HomepageTab.TabStyles.TempActivityReport,
                HomepageTab.TabStyles.TempCDReport,
                HomepageTab.TabStyles.TempReport}

            ' Walks backwards so RemoveAt never shifts an item that has not been checked yet; a
            ' forward loop would skip the item after each removal.
            For x = userAllowedTabs.Count - 1 To 0 Step -1

                If removedTabStyles.Contains(userAllowedTabs(x).TabStyle) Then

                    'remove tabstyle

                    userAllowedTabs.RemoveAt(x)

                End If

            Next

            Return userAllowedTabs

        Catch ex As Exception
            ' Any failure is passed on to the caller with its original cause.
            Throw
        End Try

    End Function

    'user list for a certain user
    Public Function GetUsersListForUser(UserID As String, Optional showInactive As Boolean = False) As List(Of PTSUser)

        If showInactive Then

            ' Template users are still excluded here; only the lockout test is dropped.
            Return Users.Where(Function(u) u.IsTemplate = False).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(c) c.UserDispensaries).Include(Function(e) e.UserDispensaries.Select(Function(f) f.Dispensary)).Include(Function(d) d.UserWards).Include(Function(g) g.UserWards.Select(Function(w) w.Ward)).Include(Function(r) r.JobRole).Include(Function(h) h.Logins).OrderBy(Function(x) x.Name).ToList

        Else

            ' A user counts as active when lockout is off, or its end date is null or already
            ' past; a lockout ending one hour from now excludes the user.
            Return Users.Where(Function(u) u.IsTemplate = False And (u.LockoutEnabled = False Or (u.LockoutEnabled = True And u.LockoutEndDateUtc <= DateTime.UtcNow) Or (u.LockoutEnabled = True And u.LockoutEndDateUtc Is Nothing))).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(c) c.UserDispensaries).Include(Function(e) e.UserDispensaries.Select(Function(f) f.Dispensary)).Include(Function(d) d.UserWards).Include(Function(g) g.UserWards.Select(Function(w) w.Ward)).Include(Function(r) r.JobRole).Include(Function(h) h.Logins).OrderBy(Function(x) x.Name).ToList

        End If

    End Function

End Class
