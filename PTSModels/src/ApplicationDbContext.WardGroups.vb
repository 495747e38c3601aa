' Covers the ward-group side of the Entity Framework context: it loads ward groups with their
' wards and collection times, searches groups by description, and lists prescriptions of one
' status for a single ward or for every ward in a group. The prescription lookup builds a query,
' runs it with ToList, and turns each row into a SimplePrescriptionAPI through
' GetSimplePrescriptionDetails. Prescriptions whose type has ExcludeFromGroupCollection set are
' left out in both the ward and the ward-group case.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function GetPrescriptionsOfStatusForWardOrWardGroup(Id As Integer, targettype As TargetTypes, status As Prescription.PrescriptionStatus, Optional userId As String = "") As IEnumerable(Of SimplePrescriptionAPI)

        Dim qPrescriptions As New List(Of Prescription)
        Select Case targettype
            Case TargetTypes.Ward

                ' Only WaitingForDelivery also requires CollectedBy to equal userId; every other
                ' status ignores userId.
                Select Case status
                    Case Prescription.PrescriptionStatus.WaitingForDelivery
                        qPrescriptions = Prescriptions.Where(Function(p) p.Status = status And p.CurrentWardId = Id And p.CollectedBy = userId And p.PrescriptionType.ExcludeFromGroupCollection = False).ToList
                    Case Else
                        qPrescriptions = Prescriptions.Where(Function(p) p.Status = status And p.CurrentWardId = Id And p.PrescriptionType.ExcludeFromGroupCollection = False).ToList
                End Select

            Case TargetTypes.WardGroup

                ' This stays a deferred query of the group's Ward entities and is composed into
                ' the prescription Where below, so it runs as part of that single query.
                Dim wardids = (From g In WardGroups
                               From w In g.Wards
                               Where g.WardGroupID = Id
                               Select w)

                Select Case status
                    Case Prescription.PrescriptionStatus.WaitingForDelivery
                        qPrescriptions = Prescriptions.Where(Function(p) wardids.Any(Function(x) x.WardID = p.CurrentWardId) And p.Status = status And p.CollectedBy = userId And p.PrescriptionType.ExcludeFromGroupCollection = False).ToList
                    Case Else
                        qPrescriptions = Prescriptions.Where(Function(p) wardids.Any(Function(x) x.WardID = p.CurrentWardId) And p.Status = status And p.PrescriptionType.ExcludeFromGroupCollection = False).ToList
                End Select

            Case Else
                ' An unrecognised target type skips the loop, so the method returns Nothing.
                qPrescriptions = Nothing

        End Select

        Dim filter As New List(Of SimplePrescriptionAPI)
        If Not IsNothing(qPrescriptions) Then
            For Each prescriptionItem In qPrescriptions
                filter.Add(GetSimplePrescriptionDetails(prescriptionItem, "", True, "", False, False))
            Next
        End If

        ' When nothing matches, callers receive Nothing rather than an empty list.
        If filter.Count > 0 Then
            Return filter
        End If

        Return Nothing

    End Function

    Public Property WardGroups As DbSet(Of WardGroup)

    Public Function GetWardGroup(id As Integer) As WardGroup

        ' Wards and CollectionTimes are eager-loaded; FirstOrDefault yields Nothing when no group
        ' has this id.
        Return WardGroups.Where(Function(w) w.WardGroupID = id).Include(Function(a) a.Wards).Include(Function(b) b.CollectionTimes).FirstOrDefault

    End Function

    Public Function GetWardGroups() As IEnumerable(Of WardGroup)

        Return WardGroups.OrderBy(Function(w) w.Description).Include(Function(b) b.CollectionTimes).Include(Function(a) a.Wards).ToList

    End Function

    Public Function SearchWardGroupsForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' Lowercasing both sides makes the match case-insensitive, so "icu" finds "North ICU".
        Dim groups As IQueryable(Of WardGroup) = WardGroups.Where(Function(w) w.Description.ToLower().Contains(q.ToLower()))

        ' Projecting only the id and description fetches just those columns before the pairs are
        ' built in memory.
        Dim results = groups.Select(Function(w) New With {w.WardGroupID, w.Description}).AsEnumerable()

        Return results.Select(Function(w) New KeyValuePair(Of String, String)(w.WardGroupID, w.Description)).Distinct.ToList()


    End Function


End Class
