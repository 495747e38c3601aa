' Extends the Identity-based database context with ward stock and controlled drug key handover
' data. The entity sets declared here back the query helpers, which filter by ward, stock item or
' amendment reason and mostly shape rows into id and text pairs for display lists. Each query runs
' in the database up to AsEnumerable or ToList, and any string formatting happens in memory after
' that. The two stock item lookups eager-load related entities so callers can read drug, ward and
' user details without further queries.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Distinct compares both key and value of each pair, so every ward appears once, and the sort
    ''' by name runs in memory.
    ''' </summary>
    Public Function getWardsWithDrugs(wardIdToExclude As Integer) As List(Of KeyValuePair(Of Integer, String))
        'Get all ward ids containing drugs and ward names, excluding the given ward
        Dim wards = (From w In WardDrugs Where w.WardID <> wardIdToExclude Select w.WardID, w.Ward.Description).AsEnumerable().Select(Function(w) New KeyValuePair(Of Integer, String)(w.WardID, w.Description)).Distinct().OrderBy(Function(w) w.Value).ToList()
        'If the user has no list of wards to review, then they have no drugs to review either
        Dim w2 As New List(Of KeyValuePair(Of Integer, String))
        ' An empty ward list returns Nothing rather than an empty list, so callers must test for
        ' Nothing.
        If Not IsNothing(wards) AndAlso wards.Count > 0 Then
            For Each w In wards
                ' This runs one count query per ward. For example, ward 5 named "Ward A" with 3
                ' rows becomes key 5 with "Ward A (3 " then the resource word and ")".
                Dim numDrugsForWard = WardDrugs.Count(Function(d) d.WardID = w.Key)
                w2.Add(New KeyValuePair(Of Integer, String)(w.Key, w.Value & " (" & numDrugsForWard.ToString & " " & PTSHelpers.GetPlural(My.Resources.DisplayResources.Drug, My.Resources.DisplayResources.Drug, numDrugsForWard) & ")"))
            Next
            Return w2
        End If
        Return Nothing
    End Function

#Region "CD Key Handover"
    ''' <summary>
    ''' Entity Framework fills DbSet properties that have public setters when the context is
    ''' created, so these backing fields are set without explicit code.
    ''' </summary>
    Private _WardStockItems As DbSet(Of WardStockItem)
    Public Property WardStockItems() As DbSet(Of WardStockItem)
        Get
            Return _WardStockItems
        End Get
        Set(ByVal value As DbSet(Of WardStockItem))
            _WardStockItems = value
        End Set
    End Property

    Private _WardStockTransactions As DbSet(Of WardStockTransaction)
    Public Property WardStockTransactions() As DbSet(Of WardStockTransaction)
        Get
            Return _WardStockTransactions
        End Get
        Set(ByVal value As DbSet(Of WardStockTransaction))
            _WardStockTransactions = value
        End Set
    End Property

    Private _CDKeyHandoverEntries As DbSet(Of CDKeyHandoverEntry)
    Public Property CDKeyHandoverEntries() As DbSet(Of CDKeyHandoverEntry)
        Get
            Return _CDKeyHandoverEntries
        End Get
        Set(ByVal value As DbSet(Of CDKeyHandoverEntry))
            _CDKeyHandoverEntries = value
        End Set
    End Property

    Private _CDReasonsForAmendment As DbSet(Of CDReasonForAmendment)
    Public Property CDReasonsForAmendment() As DbSet(Of CDReasonForAmendment)
        Get
            Return _CDReasonsForAmendment
        End Get
        Set(ByVal value As DbSet(Of CDReasonForAmendment))
            _CDReasonsForAmendment = value
        End Set
    End Property

    Public Function GetReasonForAmendment(id As Integer) As CDReasonForAmendment
        ' Returns Nothing when no reason has the given id.
        Return CDReasonsForAmendment.Where(Function(r) r.CDReasonForAmendmentID = id).FirstOrDefault()
    End Function

    Public Function SearchCDReasonsForAmendmentForUser(UserID As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        ' Both the description and the search text are lowered, so matching ignores case. Each key
        ' is the reason id converted to a string.
        Return CDReasonsForAmendment.Where(Function(a) a.Description.ToLower().Contains(q.ToLower())).Select(Function(a) New With {a.CDReasonForAmendmentID, a.Description}).AsEnumerable().Select(Function(a) New KeyValuePair(Of String, String)(a.CDReasonForAmendmentID, a.Description)).Distinct().ToList()
    End Function

    Public Function GetReasonsForAmendmentList(Type As CDReasonForAmendment.AmendmentType, isDispensary As Boolean) As List(Of CDReasonForAmendment)
        Dim registers As Integer()
        ' Reasons whose ApplicableRegisters is 2 are returned in both cases. Dispensary callers
        ' also get 1, and all other callers get 0.
        If isDispensary Then
            registers = {2, 1}
        Else
            registers = {2, 0}
        End If
        Return CDReasonsForAmendment.Where(Function(r) r.Type = Type And registers.Contains(r.ApplicableRegisters)).OrderBy(Function(r) r.Description).ToList()
    End Function

    Public Function GetRecentTransactions(WardStockItemID As Integer, TransactionTypes As WardStockTransaction.TypeOfTransaction()) As List(Of KeyValuePair(Of Integer, String))
        Dim c = Date.Now.Date
        ' The window starts at midnight 14 days before today, so the whole of that earliest day
        ' counts. Labels are built after ToList using the current culture's short date and time
        ' formats, with the newest first.
        Return WardStockTransactions.Where(Function(t) t.WardStockItemID = WardStockItemID And t.TransactionDate >= DbFunctions.AddDays(c, -14) And TransactionTypes.Contains(t.TransactionType)).OrderByDescending(Function(d) d.TransactionDate).ToList().Select(Function(a) New KeyValuePair(Of Integer, String)(a.WardStockTransactionID, PTSHelpers.GetDisplayName1(a.TransactionType) & " on " & a.TransactionDate.ToShortDateString() & " at " & a.TransactionDate.ToShortTimeString())).Distinct().ToList()
    End Function

    Public Function GetWardStockItem(WardStockItemID As Integer) As WardStockItem
        Try
            Dim i As WardStockItem = (From a In WardStockItems Where a.WardStockItemID = WardStockItemID).Include(Function(a) a.Drug).Include(Function(b) b.Ward).FirstOrDefault()
            ' When no item matches, i is Nothing and Nothing is returned. Any other failure is
            ' passed on to the caller.
            If i Is Nothing Then Return Nothing
            ' The count comes from a separate query, and it only runs once the item is known to
            ' exist.
            i.NoOfTransactions = WardStockTransactions.Count(Function(t) t.WardStockItemID = i.WardStockItemID)
            Return i
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetWardStockTransactions(WardStockItemID As Integer) As List(Of WardStockTransaction)
        Try
            ' Instigator, Witness, Ward and reason are loaded with each transaction, newest first.
            Return WardStockTransactions.Where(Function(t) t.WardStockItemID = WardStockItemID).Include(Function(a) a.WardStockItem).Include(Function(b) b.Instigator).Include(Function(c) c.Witness).Include(Function(e) e.Ward).Include(Function(f) f.CDReasonForAmendment).OrderByDescending(Function(d) d.TransactionDate).ToList()
        Catch ex As Exception
            ' Any failure yields Nothing, while an item with no transactions yields an empty list,
            ' so callers can tell the two apart.
            Return Nothing
        End Try
    End Function
#End Region

End Class
