' Data-access members of the application's Entity Framework context cover regimens, homepage tabs
' and the prescription lists shown on those tabs. Regimen reads eager-load each regimen's items
' together with each item's drug and prescription type. The search methods return ID/description
' pairs for lookups. Prescription rows come from a stored procedure called with positional
' parameters. Most reads swallow exceptions and return Nothing, so callers must check for Nothing
' as well as for empty results.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.SqlClient

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Backing fields for the public DbSet properties below; because those properties have setters,
    ''' the context can assign the sets when it initializes.
    ''' </summary>
    Private _UserViews As DbSet(Of UserView)
    Private _HomepageTabs As DbSet(Of HomepageTab)
    Private _HomepageTabFilters As DbSet(Of HomepageTabFilter)
    Private _HomepageTabSorts As DbSet(Of HomepageTabSort)

    Public Function GetRegimen(ByVal RegimenID As Integer) As Regimen
        Try
            ' FirstOrDefault gives Nothing when no regimen matches, and the Catch also gives
            ' Nothing, so callers cannot tell a missing regimen from a failed query.
            Return Regimens.Include(Function(a) a.RegimenItems).Include(Function(b) b.RegimenItems.Select(Function(c) c.Drug)).Include(Function(d) d.RegimenItems.Select(Function(e) e.PrescriptionType)).Where(Function(r) r.RegimenID = RegimenID).FirstOrDefault
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetRegimensForUser(UserID As String) As IEnumerable(Of Regimen)
        Try
            ' AsEnumerable makes the sort by Description run in memory after loading. ToList runs
            ' inside the Try, so query errors reach the Catch.
            Dim Result = Regimens.Select(Function(r) r).Include(Function(a) a.RegimenItems).Include(Function(b) b.RegimenItems.Select(Function(c) c.Drug)).Include(Function(d) d.RegimenItems.Select(Function(e) e.PrescriptionType)).AsEnumerable.OrderBy(Function(a)
                                                                                                                                                                                                                                                          Return a.Description
                                                                                                                                                                                                                                                      End Function).ToList
            Return Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SearchRegimensForUser(ByVal userId As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        ' Both sides are lowercased for a case-insensitive match. The projection keeps the SQL to
        ' two columns, and the KeyValuePair is built in memory; for example, ID 7 becomes the key
        ' "7". Distinct drops repeated pairs.
        Return Regimens.Where(Function(a) a.Description.ToLower.Contains(q.ToLower)).Select(Function(a) New With {a.RegimenID,
                                                                                                                  a.Description}).AsEnumerable.Select(Function(a) New KeyValuePair(Of String, String)(a.RegimenID, a.Description)).Distinct.ToList
    End Function

    Public Property UserViews As DbSet(Of UserView)
        Get
            Return _UserViews
        End Get
        Set(value As DbSet(Of UserView))
            _UserViews = value
        End Set
    End Property

    Public Property HomepageTabs As DbSet(Of HomepageTab)
        Get
            Return _HomepageTabs
        End Get
        Set(value As DbSet(Of HomepageTab))
            _HomepageTabs = value
        End Set
    End Property

    Public Property HomepageTabFilters As DbSet(Of HomepageTabFilter)
        Get
            Return _HomepageTabFilters
        End Get
        Set(value As DbSet(Of HomepageTabFilter))
            _HomepageTabFilters = value
        End Set
    End Property

    Public Property HomepageTabSorts As DbSet(Of HomepageTabSort)
        Get
            Return _HomepageTabSorts
        End Get
        Set(value As DbSet(Of HomepageTabSort))
            _HomepageTabSorts = value
        End Set
    End Property

    'Homepage section
    Public Overridable Function GetHomepageTabs(ByVal userID As String) As List(Of HomepageTab)
        ' Tabs whose TabStyle is one of the three temporary styles are excluded, and each returned
        ' tab carries its filters and sorts.
        Return HomepageTabs.Include(Function(x) x.HomepageTabFilters).Include(Function(y) y.HomepageTabSorts).Where(Function(h) {HomepageTab.TabStyles.TempActivityReport,
                                                                                                                                  HomepageTab.TabStyles.TempCDReport,
                                                                                                                                  HomepageTab.TabStyles.TempReport}.Contains(h.TabStyle) = False).ToList
    End Function

    Public Overridable Function SearchHomepageTabsForUser(ByVal userId As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        Return HomepageTabs.Where(Function(a) a.Description.ToLower.Contains(q.ToLower)).Select(Function(a) New With {a.HomepageTabID,
                                                                                                                      a.Description}).AsEnumerable.Select(Function(a) New KeyValuePair(Of String, String)(a.HomepageTabID, a.Description)).Distinct.ToList
    End Function

''' <summary>
''' Runs the GetPrescriptionsForHomepageTab procedure for one tab and page, with a row cap chosen by
''' tab style.
''' </summary>
Public Overridable Function GetPrescriptionsForHomepageTab(ByVal homepageTabID As Integer, ByVal userID As String, ByVal tabStyle As HomepageTab.TabStyles, Optional ByVal forceUpdate As Boolean = False, Optional ByVal page As Integer = 1, Optional ByVal pagesize As Integer = 50) As List(Of SimplePrescriptionAPI)
        Dim toptop As Integer
        ' Report and TempReport tabs take their cap from the REPORTMAX setting, and every other
        ' style uses 1000. CInt runs outside the Try, so a non-numeric setting throws to the
        ' caller.
        If tabStyle = HomepageTab.TabStyles.Report Or tabStyle = HomepageTab.TabStyles.TempReport Then
            toptop = CInt(GetAppSetting("REPORTMAX"))
        Else
            toptop = 1000
        End If

        ' The parameter order must match the positional order in the procedure call below, because
        ' values are bound by position in that string.
        Dim param0 As New SqlParameter("@homepageTabID", SqlDbType.Int) With {.Value = homepageTabID}
        Dim param1 As New SqlParameter("@userID", SqlDbType.NVarChar, 128) With {.Value = userID}
        ' CountOnly and isReport are fixed at 0, so the procedure is always asked for rows rather
        ' than a count.
        Dim param2 As New SqlParameter("@CountOnly", SqlDbType.Bit) With {.Value = 0}
        Dim param3 As New SqlParameter("@topn", SqlDbType.Int) With {.Value = toptop}
        Dim param4 As New SqlParameter("@forceUpdate", SqlDbType.Bit) With {.Value = forceUpdate}
        Dim param5 As New SqlParameter("@page", SqlDbType.Int) With {.Value = page}
        Dim param6 As New SqlParameter("@pagesize", SqlDbType.Int) With {.Value = pagesize}
        Dim param7 As New SqlParameter("@isReport", SqlDbType.Bit) With {.Value = 0}

        ' The 120-second timeout is set on the shared Database object, so it also applies to later
        ' commands on this context.
        Database.CommandTimeout = 120

        Try
            ' ToList forces execution inside the Try. A failure returns Nothing, while a query
            ' with no rows returns an empty list.
            Return Database.SqlQuery(Of SimplePrescriptionAPI)("GetPrescriptionsForHomepageTab @homepageTabID, @userID, @CountOnly, @topn, @forceUpdate, @page, @pagesize, @isReport",
                                                               param0, param1, param2, param3, param4, param5, param6, param7).ToList
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Class
