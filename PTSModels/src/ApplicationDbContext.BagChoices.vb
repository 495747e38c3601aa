Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    'It may be worth investigating whether storing Wards or Prescription Types as strings would be an overall resource gain compared to calling the following functions too many times.

    Function SearchBagsForUser(UserID As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of Integer, String))
        ' Matching ignores case and may hit anywhere in the description. Distinct compares both
        ' the ID and the description of each pair. A Nothing search term throws here.
        Return GetBagListForUser(UserID) _
        .Where(Function(f) f.Description.ToString().ToUpper().Contains(q.ToUpper())) _
        .Select(Function(b) New With {.BagID = b.BagID, .Description = b.Description, .WardList = b.WardList}).AsEnumerable() _
        .Select(Function(a) New KeyValuePair(Of Integer, String)(a.BagID, a.Description)) _
        .OrderBy(Function(x) x.Value) _
        .Distinct() _
        .ToList()
    End Function

    Public Function getRemainingWardsForBag(BagId As Integer, ByVal UserId As String) As List(Of Ward)
        Try
            Dim BagWards = (From b In Bags From w In b.Wards Where b.BagID = BagId Select w).ToList()
            Dim Wards = GetWardListForUser(UserId, False)
            If BagWards Is Nothing Then
                Return Wards
            Else
                Return (From w In Wards Where (Not BagWards.Contains(w)) Order By w.Description Select w).ToList()
            End If
        Catch ex As Exception
            ' Any failure returns Nothing rather than an empty list, so callers must check for
            ' Nothing.
            Return Nothing
        End Try
    End Function


    Public Function getRemainingTypesForBag(BagId As Integer, ByVal UserId As String) As List(Of PrescriptionType)
        Try
            Dim BagPrescriptionTypes = (From b In Bags From t In b.PrescriptionTypes Where b.BagID = BagId Select t).ToList()
            Dim PrescriptionTypes = getPrescriptionTypeListForUser(UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, False, 0)
            If BagPrescriptionTypes Is Nothing Then
                Return PrescriptionTypes
            Else
                Return (From t In PrescriptionTypes Where (Not BagPrescriptionTypes.Contains(t)) Order By t.Description Select t).ToList()
            End If
        Catch ex As Exception
            ' Any failure returns Nothing rather than an empty list, so callers must check for
            ' Nothing.
            Return Nothing
        End Try
    End Function

    Public Function getValidBagsForPrescription(prescription As Prescription) As IEnumerable(Of Bag)
        'Bags for prescriptions must not be disposable, and must not share a Ward with an existing open prescription. The Prescription Type will be used to highlight which bags are "recommended".
        Database.Log = Sub(s) Debug.WriteLine(s)
        'DEBUG WRITELINE CAN BE DISABLED IF UNNEEDED. 

        Dim AllBags = (From b In Bags From w In b.Wards Where (w.WardID = prescription.CurrentWardId And b.Disposable = False) Select b).Include(Function(t) t.PrescriptionTypes).OrderBy(Function(a) a.Description).Distinct().AsNoTracking().ToList() ' find all live bags that share a ward with the prescription problem, including their prescription types
        ' Bags with no prescription types take any prescription.
        Dim BagsWithNoRecommendationAttached = AllBags.Where(Function(b) b.PrescriptionTypes.Count = 0).ToList()
        ' Bags whose types include this prescription's type are kept. Bags that have types but
        ' none matching are dropped when the list is rebuilt below.
        Dim BagsWithRecommendation = (From b In AllBags From t In b.PrescriptionTypes Where prescription.PrescriptionTypeId = t.PrescriptionTypeId Select b).ToList()

        AllBags.Clear()
        AllBags.AddRange(BagsWithNoRecommendationAttached)
        AllBags.AddRange(BagsWithRecommendation)

        ' Walk backwards so that RemoveAt does not shift bags not yet visited.
        For i = AllBags.Count - 1 To 0 Step -1
            'If a bag contains open prescriptions, the prescription must also be open too. 
            Dim TmpList = GetPrescriptionsInBag(AllBags(i).BagID, True)
            ' A prescription counts as open when it is Collected or WaitingForDelivery.
            If (From p As Prescription In TmpList Where p.Status = Prescription.PrescriptionStatus.Collected Or p.Status = Prescription.PrescriptionStatus.WaitingForDelivery).Count() > 0 Then
                If prescription.Status = Prescription.PrescriptionStatus.Collected Or prescription.Status = Prescription.PrescriptionStatus.WaitingForDelivery Then
                    ' The badge shows every prescription in the bag, not only open ones. The bags
                    ' were loaded with AsNoTracking, so these description edits are never saved.
                    AllBags(i).Description &= " <span class='label label-danger'>" & TmpList.Count & "</span>"
                Else
                    'Ensure bags containing an open prescription are not accepted
                    AllBags.RemoveAt(i)
                End If
            Else
                'If a prescription is closed, allow added the bag. 
                If TmpList.Count = 0 Then
                    AllBags(i).Description &= " <span class='label label-default'>" & TmpList.Count & "</span>"
                Else
                    AllBags(i).Description &= " <span class='label label-success'>" & TmpList.Count & "</span>"
                End If
            End If
        Next

        ' Sort again because the appended lists broke the order. The badge comes after the name,
        ' so bags still sort by name first.
        Return AllBags.OrderBy(Function(x) x.Description).ToList()
    End Function

    Public Function getValidBagsForWard(WardId As Integer) As IEnumerable(Of Bag)
        'Bags for wards must not have any existing open prescriptions. The list of bags simply shows all bags that a ward "can" use.

        Dim AllBags = (From b In Bags From w In b.Wards Where (w.WardID = WardId) Select b).OrderBy(Function(a) a.Description).Distinct().AsNoTracking().ToList() ' find all bags that share the ward

        ' Walk backwards so that RemoveAt does not shift bags not yet visited.
        For i = AllBags.Count - 1 To 0 Step -1
            Dim TmpList = GetPrescriptionsInBag(AllBags(i).BagID, True)
            If (From p As Prescription In TmpList Where p.Status = Prescription.PrescriptionStatus.Collected Or p.Status = Prescription.PrescriptionStatus.WaitingForDelivery).Count() > 0 Then
                'Ensure bags containing an open prescription are not accepted
                AllBags.RemoveAt(i)
            Else
                'If a prescription is closed, allow added the bag. 
                If TmpList.Count = 0 Then
                    ' For example, a bag holding 3 closed prescriptions shows "Bag A (3)". The
                    ' bags are untracked, so the suffix is never saved.
                    AllBags(i).Description &= " (" & TmpList.Count & ")"
                Else
                    AllBags(i).Description &= " (" & TmpList.Count & ")"
                End If
            End If
        Next
        Return AllBags.OrderBy(Function(x) x.Description).ToList()
    End Function

    Function GetBagTypeDescriptions() As List(Of String)
        Return (From d In Bags Where d.TypeDescription <> "" Select d.TypeDescription).Distinct().ToList()
    End Function




    Public Property Wards As DbSet(Of Ward)

    Public Property Dispensaries As DbSet(Of Dispensary)
    Public Property DispensaryDrugs As DbSet(Of DispensaryDrug)

End Class
