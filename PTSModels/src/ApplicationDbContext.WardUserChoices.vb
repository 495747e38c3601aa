' Lists the users and the ward groups not yet linked to a given ward, as choices for adding to it.
' Each method loads all candidates and the ward's current links into memory, then drops the linked
' ones by reference equality. This works because one context returns the same tracked instance for
' each key.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Newtonsoft.Json
Imports System.Web
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Entity.ModelConfiguration.Conventions
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Xml.XPath

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function getRemainingUsersForWard(wardId As Integer) As IEnumerable(Of PTSUser)
        Try
            ' Keeps users without dispensary staff status whose lockout is off, expired or has no
            ' end date. In VB And binds tighter than Or, so each Or branch is a self-contained And
            ' pair.
            Dim olist = (From u As PTSUser In Users
                         From c As IdentityUserClaim In u.Claims
                         Where c.ClaimType = "DISPENSARYSTAFF" And c.ClaimValue = "False" And (u.LockoutEnabled = False Or u.LockoutEnabled = True And u.LockoutEndDateUtc <= Date.UtcNow Or u.LockoutEnabled = True And u.LockoutEndDateUtc Is Nothing)
                         Select u).ToList

            Dim assocUsers = (From w As Ward In Wards
                              From u As UserWard In w.UserWards
                              Where w.WardID = wardId
                              Select u.PTSUser).ToList

            If (Not assocUsers Is Nothing) Then
                ' Distinct removes repeats that arise when one user holds several matching claims.
                Dim filteredList As List(Of PTSUser) = (From ddl In olist
                                                        Where Not assocUsers.Contains(ddl)
                                                        Distinct).ToList

                Return filteredList
            Else
                Return olist
            End If
        Catch ex As Exception
            ' Any failure yields Nothing rather than an empty list, so callers must check for it.
            Return Nothing
        End Try
    End Function

    Public Function getRemainingWardGroupsForWard(wardId As Integer) As IEnumerable(Of WardGroup)
        Try
            Dim olist = (From d As WardGroup In WardGroups
                         Select d).ToList

            Dim assocList = (From w As Ward In Wards
                             From d As WardGroup In w.WardGroups
                             Where w.WardID = wardId
                             Select d).ToList

            If (Not assocList Is Nothing) Then
                ' Each group comes from WardGroups only once, so no Distinct is needed here.
                Dim filteredList As List(Of WardGroup) = (From d In olist
                                                          Where Not assocList.Contains(d)).ToList

                Return filteredList
            Else
                Return olist
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
