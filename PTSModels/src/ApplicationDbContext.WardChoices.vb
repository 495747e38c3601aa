' Supplies ward lookups: a case-insensitive ward search that returns ID/description pairs, and two
' lists of the dispensaries or bags not yet linked to a given ward. Each method loads every
' dispensary or bag, then removes the ones the ward already holds.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function SearchWardsForUser(ByVal userId As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        ' Text matching runs in the query; the pairs are built in memory after AsEnumerable, and
        ' Distinct drops repeated ID/description pairs. For example, q "icu" matches "Surgical
        ' ICU".
        Return Wards.Where(Function(w) w.Description.ToLower.Contains(q.ToLower)).Select(Function(w) New With {Key w.WardID, Key w.Description}).AsEnumerable.Select(Function(o) New KeyValuePair(Of String, String)(o.WardID, o.Description)).Distinct.ToList
    End Function

    Public Function getRemainingDispensariesForWard(wardId As Integer) As IEnumerable(Of Dispensary)
        Try
            ' A wardId of 0 returns every dispensary sorted by description; the other results keep
            ' query order.
            If wardId = 0 Then
                Return Dispensaries.ToList.OrderBy(Function(d) d.Description)
            Else
                Dim allDispensariesList As List(Of Dispensary) = Dispensaries.ToList
                Dim newDispensariesList As List(Of WardDispensary) = (From w In Wards, d In w.Dispensaries Where w.WardID = wardId Select d).ToList
                If newDispensariesList IsNot Nothing Then
                    ' Exclusion compares DispensaryID, since the ward holds WardDispensary links
                    ' rather than Dispensary rows.
                    Return allDispensariesList.Where(Function(d) Not newDispensariesList.Any(Function(wd) wd.DispensaryID = d.DispensaryID)).ToList
                Else
                    Return allDispensariesList
                End If
            End If

        Catch ex As Exception
            ' Any failure is passed on to the caller with its original stack trace.
            Throw
        End Try
    End Function

    Public Function getRemainingBagsForWard(wardId As Integer) As IEnumerable(Of Bag)
        Try
            Dim allBagsList As List(Of Bag) = Bags.ToList
            Dim newBagsList As List(Of Bag) = (From w In Wards, b In w.Bags Where w.WardID = wardId Select b).ToList
            If newBagsList IsNot Nothing Then
                ' Contains relies on the Bag type's equality, unlike the ID comparison used for
                ' dispensaries.
                Return allBagsList.Where(Function(b) Not newBagsList.Contains(b)).ToList
            Else
                Return allBagsList
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
