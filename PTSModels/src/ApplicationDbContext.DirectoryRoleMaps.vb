' Loads an Active Directory to job role map and fills its job role with copies of a template
' user's claims and user views. It then attaches either dispensaries or wards, depending on the
' template's DISPENSARYSTAFF claim. A second function looks up a user's barcode by user ID.
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity.Infrastructure
Imports GovukNotify.Models

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function GetPTSActiveDirectoryToJobRoleMap(PTSActiveDirectoryToJobRoleMapId As Integer) As PTSActiveDirectoryToJobRoleMap
        Try
            ' AsNoTracking, so the claims, views, dispensaries and wards added below are not
            ' tracked by the context. A missing map ID returns Nothing.
            Dim model As PTSActiveDirectoryToJobRoleMap = PTSActiveDirectoryToJobRoleMaps.Where(Function(m) m.PTSActiveDirectoryToJobRoleMapID = PTSActiveDirectoryToJobRoleMapId).Include(Function(a) a.JobRole).AsNoTracking().FirstOrDefault()
            If IsNothing(model) Then Return Nothing

            'get the template for this role
            Dim d As PTSUser = GetUserDetails("TEMPLATE" & model.JobRoleID, False)
            If Not IsNothing(d) Then
                'add in roles/claims
                model.JobRole.Claims = New List(Of IdentityUserClaim)

                For Each claim As IdentityUserClaim In d.Claims
                    model.JobRole.Claims.Add(New IdentityUserClaim With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = claim.UserId})

                Next

                model.JobRole.UserViews = New List(Of UserView)
                For Each view As UserView In d.UserViews
                    Dim newView As New UserView With {.IsDefault = view.IsDefault, .PTSUserID = view.PTSUserID, .TabIndex = view.TabIndex, .HomepageTabID = view.HomepageTabID}
                    model.JobRole.UserViews.Add(newView)

                Next

                ' Only the exact string "True" selects dispensaries; any other value or a missing
                ' claim takes the ward branch.
                If GetUserClaimValue(d, "DISPENSARYSTAFF") = "True" Then
                    ' Split on commas without trimming, so "3,5" gives "3" and "5", and an empty
                    ' string gives one empty ID.
                    Dim DispensaryIDs = model.WardOrDispensaryIds.Split(",").ToList()
                    For Each DispensaryId In DispensaryIDs
                        Dim Dispensary = Nothing
                        Dispensary = GetDispensaryForAPI(DispensaryId)
                        If Not IsNothing(Dispensary) Then
                            model.Dispensaries.Add(Dispensary)
                        End If
                    Next
                Else
                    Dim WardIDs = model.WardOrDispensaryIds.Split(",").ToList()
                    For Each WardID In WardIDs
                        ' Unlike dispensaries, the ward result is added without a Nothing check.
                        model.Wards.Add(GetWard(WardID, False))
                    Next
                End If

                Return model
            End If

            ' The map exists but has no template user, so the caller still gets Nothing.
            Return Nothing

        Catch ex As Exception
            ' Every failure reaches the caller. Nothing means only that no map or template user was found.
            Throw
        End Try

    End Function

    Function GetBarcodeForUser(UserID As String) As String
        ' The barcode is the user's UserName; an unknown ID gives Nothing.
        Return Users.Where(Function(u) u.Id = UserID).Select(Function(u) u.UserName).FirstOrDefault()

    End Function

End Class
