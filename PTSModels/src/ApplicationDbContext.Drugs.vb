' Adds drug queries to the Entity Framework context: one drug with its GTINs, all drugs, and a
' search of drugs a ward or dispensary does not yet stock. The search loads matching drugs and the
' location's stock separately, then filters them in memory.
Imports System.Data.Entity
Imports System.Data.Entity.Core.Metadata.Edm
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)


    Public Property GTINs As DbSet(Of GTIN)
    
    Public Function GetDrug(DrugId As String) As Drug
        ' Include eagerly loads the GTINs collection, and FirstOrDefault returns Nothing when no
        ' drug has this ID.
        Return Drugs.Include("GTINs").Where(Function(d) d.DrugID = DrugId).FirstOrDefault()
    End Function

    Public Function GetDrugListForUser(UserID As String) As IEnumerable(Of Drug)
        Return (From d In Drugs).ToList()
    End Function

    Public Function AddWardStockDrugSearch(q As String, WardId As Integer, isDispensary As Boolean) As IEnumerable(Of KeyValuePair(Of String, String))
        ' Any exception is passed on to the caller.
        AddWardStockDrugSearch = Nothing
        Try
            Dim dwslist As List(Of Drug)
            ' Lower-casing both sides makes the substring match case-insensitive, so q "PARA"
            ' matches "Paracetamol 500mg".
            dwslist = (From d In Drugs
                       Where d.Description.ToLower().Contains(q.ToLower)).AsNoTracking.ToList
            Dim wslist As List(Of Drug) = Nothing
            ' isDispensary decides whether WardId is compared with DispensaryID or with WardID.
            If isDispensary Then
                wslist = (From d In WardStockItems Where d.DispensaryID = WardId).AsNoTracking.Select(Of Drug)(Function(d) d.Drug).ToList
            Else
                wslist = (From d In WardStockItems Where d.WardID = WardId).AsNoTracking.Select(Of Drug)(Function(d) d.Drug).ToList
            End If
            If wslist Is Nothing Then
                Return (From d In dwslist Select New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct.ToList
            Else
                ' Keyed by DrugID, which the stock list's Create form posts; drugs already listed are left out.
                Return (From d In dwslist Where Not wslist.Any(Function(w) w.DrugID = d.DrugID) Select New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct.ToList
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        End Try
    End Function

End Class
