' Loads a single non-template user whose user name equals the barcode, eagerly fetching logins,
' claims, views with homepage tabs, dispensaries, wards, job role and password history, and audits
' only on request. It then widens the user's memberships in memory. A user whose DISPENSARYSTAFF
' claim is "True" gains every ward served by their dispensaries. Any other user gains every
' dispensary serving their wards. This method never calls SaveChanges, so the added rows exist
' only on the returned object.
#Region "Imports"
Imports System.Data.Entity
Imports System.Data.Entity.Spatial
Imports Microsoft.AspNet.Identity.EntityFramework
#End Region

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Returns Nothing when no user matches or when the widening step throws, so callers cannot
    ''' tell those cases apart.
    ''' </summary>
    Public Function GetUserDetailsFromBarcode(ByVal UserBarcode As String, Optional ByVal loadUserAudits As Boolean = False) As PTSUser
        Dim theUser As PTSUser
        If loadUserAudits Then
            ' The barcode is compared with UserName and template accounts are excluded, so
            ' FirstOrDefault gives Nothing for an unknown or template-only barcode.
            theUser = Users.Where(Function(u) u.UserName = UserBarcode And u.IsTemplate = False) _
                            .Include(Function(l) l.Logins) _
                                .Include(Function(a) a.Claims) _
                                    .Include(Function(b) b.UserViews) _
                                            .Include(Function(h) h.UserViews.Select(Function(w) w.HomepageTab)) _
                                                    .Include(Function(h) h.UserAudits) _
                                                        .Include(Function(c) c.UserDispensaries) _
                                                            .AsNoTracking _
                                                            .Include(Function(e) e.UserDispensaries.Select(Function(u) u.Dispensary)) _
                                                                .Include(Function(d) d.UserWards) _
                                                                    .AsNoTracking _
                                                                    .Include(Function(g) g.UserWards.Select(Function(w) w.Ward)) _
                                                                        .Include(Function(h) h.JobRole) _
                                                                            .Include(Function(i) i.PasswordHistory) _
                                                                                .FirstOrDefault
        Else
            ' This is the same query without the UserAudits include, so any new include must be
            ' added to both branches.
            theUser = Users.Where(Function(u) u.UserName = UserBarcode And u.IsTemplate = False) _
                            .Include(Function(l) l.Logins) _
                                .Include(Function(a) a.Claims) _
                                    .Include(Function(b) b.UserViews) _
                                            .Include(Function(h) h.UserViews.Select(Function(w) w.HomepageTab)) _
                                                        .Include(Function(c) c.UserDispensaries) _
                                                            .AsNoTracking _
                                                            .Include(Function(e) e.UserDispensaries.Select(Function(u) u.Dispensary)) _
                                                                .Include(Function(d) d.UserWards) _
                                                                    .AsNoTracking _
                                                                    .Include(Function(g) g.UserWards.Select(Function(w) w.Ward)) _
                                                                        .Include(Function(h) h.JobRole) _
                                                                            .Include(Function(i) i.PasswordHistory) _
                                                                                .FirstOrDefault
        End If

        ' Only the widening below is guarded; an exception from the queries above is not caught
        ' here.
        Try
            If Not IsNothing(theUser) Then
                ' A missing claim, or any value other than "True", sends the user down the
                ' ward-to-dispensary branch.
                If theUser.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True" Then
                    If IsNothing(theUser.UserWards) Then theUser.UserWards = New List(Of UserWard)
                    For Each ud As UserDispensary In theUser.UserDispensaries
                        For Each wd In ud.Dispensary.Wards
                            ' Matching by WardID keeps an existing row and its IsDefault flag. For
                            ' example, if dispensaries A and B both serve ward 7, only one row is
                            ' added. New rows set Ward so later checks can read uw.Ward.WardID.
                            If theUser.UserWards.Where(Function(uw) uw.Ward.WardID = wd.WardID).Count = 0 Then
                                ' Derived wards are never marked as the default.
                                theUser.UserWards.Add(New UserWard With {.Ward = wd.Ward, .WardID = wd.WardID, .IsDefault = False, .PTSUser = theUser, .PTSUserId = theUser.Id})
                            End If
                        Next
                    Next
                Else
                    If IsNothing(theUser.UserDispensaries) Then theUser.UserDispensaries = New List(Of UserDispensary)
                    For Each uw As UserWard In theUser.UserWards
                        For Each dsp In uw.Ward.Dispensaries
                            ' Matching by DispensaryID prevents duplicates when several wards
                            ' share one dispensary.
                            If theUser.UserDispensaries.Where(Function(ud) ud.DispensaryID = dsp.DispensaryID).Count = 0 Then
                                ' Derived dispensaries are shown on the homepage but are not the
                                ' default.
                                theUser.UserDispensaries.Add(New UserDispensary With {.Dispensary = dsp.Dispensary, .DispensaryID = dsp.DispensaryID, .displayOnHomepage = True, .isDefault = False, .PTSUser = theUser, .PTSUserId = theUser.Id})
                            End If
                        Next
                    Next
                End If


                Return theUser
            End If

            Return Nothing
        Catch ex As Exception
            ' Any failure during widening discards the loaded user entirely.
            Return Nothing
        End Try
    End Function


End Class
