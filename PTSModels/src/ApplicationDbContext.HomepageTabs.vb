' Adds homepage-tab queries to the Identity-based context: finding users or templates not yet
' placed on a tab, running the manifest, event and count stored procedures, and loading tabs, user
' views and status filters with their related rows. GetPrescriptionCountForUserView first calls
' GetUserView to learn the tab's style, which picks the stored procedure to run and its argument
' list. Most methods catch every exception and return Nothing, 0 or an empty set, so callers
' cannot tell a failure from an empty result.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Newtonsoft.Json
Imports System.Data.Entity.Infrastructure

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' pickRoles selects template users (True) or ordinary users (False). The result holds users of
    ''' that kind with no user view on the tab, as (Id, Name) pairs sorted by name, or Nothing on
    ''' any exception.
    ''' </summary>
    Public Overridable Function GetUsersToAllocateToTab(ByVal homepageTabID As Integer, ByVal pickRoles As Boolean) As List(Of KeyValuePair(Of String, String))
        Try
            Dim templates = Users.Where(Function(u) u.IsTemplate = pickRoles).ToList
            Dim usersNotAllocated As List(Of KeyValuePair(Of String, String))

            ' Flattening UserViews gives one row per view, so a user with two views on the tab
            ' appears twice. The Contains check below only tests membership, so the repeats do no
            ' harm.
            Dim tabUsers = Users.SelectMany(Function(u) u.UserViews, Function(u, uv) New With {Key .u = u, Key .uv = uv}).Where(Function(w) w.u.IsTemplate = pickRoles And w.uv.HomepageTabID = homepageTabID).Select(Function(u) u.u).ToList
            If tabUsers Is Nothing Then
                usersNotAllocated = templates.Select(Function(a) New KeyValuePair(Of String, String)(a.Id, a.Name)).Distinct.OrderBy(Function(o) o.Value).ToList
            Else
                ' Contains compares entity references. This matches because both lists are tracked
                ' queries on this context, so rows with the same key come back as the same
                ' instance. Distinct then drops pairs whose Id and Name are both equal.
                usersNotAllocated = templates.Where(Function(t) Not tabUsers.Contains(t)).Select(Function(a) New KeyValuePair(Of String, String)(a.Id, a.Name)).Distinct.OrderBy(Function(o) o.Value).ToList
            End If
            Return usersNotAllocated
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure on a separate context and loads its first result set into one
    ''' DataTable. If execution fails, the inner Catch leaves a DataSet with no tables, and Nothing
    ''' is returned only when setup outside that block throws.
    ''' </summary>
    Public Overridable Function GetDeliveryManifest(ByVal homepageTabID As Integer, ByVal userID As String) As DataSet
        Try
            Dim dsResult As DataSet = New DataSet
            Using db As ApplicationDbContext = New ApplicationDbContext
                Dim cmd = db.Database.Connection.CreateCommand
                Dim homepageTabIDParameter As New SqlParameter("@homepageTabID", SqlDbType.Int)
                homepageTabIDParameter.Value = homepageTabID
                ' The user id goes in as nvarchar with size 128.
                Dim PTSUserIDParameter As New SqlParameter("@userID", SqlDbType.NVarChar, 128)
                PTSUserIDParameter.Value = userID
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "GetDeliveryManifest"
                cmd.Parameters.Add(homepageTabIDParameter)
                cmd.Parameters.Add(PTSUserIDParameter)
                Try
                    ' The command was built from the raw connection, so the connection must be
                    ' opened by hand, and the Finally closes it whether or not the reader
                    ' succeeds.
                    db.Database.Connection.Open()
                    Dim reader = cmd.ExecuteReader
                    Dim t As New DataTable
                    t.Load(reader)
                    dsResult.Tables.Add(t)
                Catch ex As Exception

                Finally
                    db.Database.Connection.Close()
                End Try

            End Using

            Return dsResult
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Has no error handling, so database errors reach the caller. The 120-second timeout stays set
    ''' on this context instance for every later command it runs.
    ''' </summary>
    Public Overridable Function GetEventsForHomepageTab(ByVal homepagetabID As Integer, ByVal userID As String) As List(Of EventSearchResult)
            Dim homepageTabIDParam = New SqlParameter("@homepageTabID", homepagetabID)
            Dim PTSUserIDParam = New SqlParameter("@userID", userID)
            Database.CommandTimeout = 120
            Dim events As List(Of EventSearchResult) = Database.SqlQuery(Of EventSearchResult)("GetEventsForHomepageTab @homepageTabID, @userID", homepageTabIDParam, PTSUserIDParam).ToList
            Return events
    End Function


    ''' <summary>
    ''' Returns 0 when the view is missing, belongs to another user or the procedure fails. CInt on
    ''' the REPORTMAX setting sits outside any Try, so a non-numeric setting throws to the caller.
    ''' </summary>
    Public Overridable Function GetPrescriptionCountForUserView(ByVal userViewID As Integer, ByVal userID As String, Optional ByVal forceUpdate As Boolean = False) As Integer
        Dim userView = GetUserView(userID, userViewID)
        If Not IsNothing(userView) Then
            Dim maxRecords As Integer
            ' maxRecords is only used in the final branch. For example, a standard tab sends topn
            ' 1000, page 1 and pagesize 1000, while a Report tab sends REPORTMAX for both.
            If userView.HomepageTab.TabStyle = HomepageTab.TabStyles.Report Or userView.HomepageTab.TabStyle = HomepageTab.TabStyles.TempReport Or userView.HomepageTab.TabStyle = HomepageTab.TabStyles.TempActivityReport Or userView.HomepageTab.TabStyle = HomepageTab.TabStyles.TempCDReport Then
                maxRecords = CInt(GetAppSetting("REPORTMAX"))
            Else
                maxRecords = 1000
            End If
            Dim homepageTabIDParam As System.Data.SqlClient.SqlParameter
            Dim PTSUserIDParam As System.Data.SqlClient.SqlParameter
            Dim CountOnlyParam As System.Data.SqlClient.SqlParameter
            Dim topNParam As System.Data.SqlClient.SqlParameter
            Dim forceUpdateParam As System.Data.SqlClient.SqlParameter
            Dim pageParam As System.Data.SqlClient.SqlParameter
            Dim pagesizeParam As System.Data.SqlClient.SqlParameter
            Dim isReportParam As System.Data.SqlClient.SqlParameter
            If userView.HomepageTab.TabStyle = HomepageTab.TabStyles.TempActivityReport Then
                homepageTabIDParam = New System.Data.SqlClient.SqlParameter("@homepageTabID", userView.HomepageTabID)
                PTSUserIDParam = New System.Data.SqlClient.SqlParameter("@userID", userID)
                CountOnlyParam = New System.Data.SqlClient.SqlParameter("@CountOnly", 1)
                Dim countParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter("@count", System.Data.SqlDbType.Int)
                countParam.Direction = System.Data.ParameterDirection.Output

                Try
                    ' Arguments are positional, so the literal 0 fills the procedure's fourth
                    ' slot. The count is read from the output parameter once the command has
                    ' finished.
                    Database.ExecuteSqlCommand("GetEventsForHomepageTab @homepageTabID, @userID, @CountOnly,0, @count OUT", homepageTabIDParam, PTSUserIDParam, CountOnlyParam, countParam)

                    Return CInt(countParam.Value)
                Catch ex As Exception
                    Return 0
                End Try

            ElseIf userView.HomepageTab.TabStyle = HomepageTab.TabStyles.TempCDReport Then

                homepageTabIDParam = New System.Data.SqlClient.SqlParameter("@homepageTabID", userView.HomepageTabID)
                PTSUserIDParam = New System.Data.SqlClient.SqlParameter("@userID", userID)
                CountOnlyParam = New System.Data.SqlClient.SqlParameter("@CountOnly", 1)
                Dim countParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter("@count", System.Data.SqlDbType.Int)
                countParam.Direction = System.Data.ParameterDirection.Output
                Try
                    ' This procedure takes no fourth argument before the output count, unlike the
                    ' events call above.
                    Database.ExecuteSqlCommand("GetTransactionsForHomepageTab @homepageTabID, @userID, @CountOnly, @count OUT", homepageTabIDParam, PTSUserIDParam, CountOnlyParam, countParam)

                    Return CInt(countParam.Value)
                Catch ex As Exception
                    Return 0
                End Try

            Else
                homepageTabIDParam = New System.Data.SqlClient.SqlParameter("@homepageTabID", userView.HomepageTabID)
                PTSUserIDParam = New System.Data.SqlClient.SqlParameter("@userID", userID)
                CountOnlyParam = New System.Data.SqlClient.SqlParameter("@CountOnly", 1)
                topNParam = New System.Data.SqlClient.SqlParameter("@topn", maxRecords)
                ' forceUpdate is passed through unchanged from the optional argument, which
                ' defaults to False.
                forceUpdateParam = New System.Data.SqlClient.SqlParameter("@forceUpdate", forceUpdate)
                pageParam = New System.Data.SqlClient.SqlParameter("@page", SqlDbType.Int)
                pageParam.Value = 1
                pagesizeParam = New System.Data.SqlClient.SqlParameter("@pagesize", SqlDbType.Int)
                pagesizeParam.Value = maxRecords
                isReportParam = New System.Data.SqlClient.SqlParameter("@isReport", SqlDbType.Bit)
                ' isReport is always sent as 0 here, including for the Report and TempReport
                ' styles that reach this branch.
                isReportParam.Value = 0
                Dim countParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter("@count", System.Data.SqlDbType.Int)
                countParam.Direction = System.Data.ParameterDirection.Output

                Try
                    Database.ExecuteSqlCommand("GetPrescriptionsForHomepageTab @homepageTabID, @userID, @CountOnly, @topn, @forceUpdate, @page, @pagesize, @isReport, @count OUT", homepageTabIDParam, PTSUserIDParam, CountOnlyParam, topNParam, forceUpdateParam, pageParam, pagesizeParam, isReportParam, countParam)

                    Return CInt(countParam.Value)
                Catch ex As Exception
                    Return 0
                End Try

            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Eager-loads the tab's filters and sorts, and returns Nothing when no tab has that id.
    ''' </summary>
    Public Function GetHomepageTab(ByVal homepageTabID As Integer) As HomepageTab
        Return HomepageTabs.Where(Function(t) t.HomepageTabID = homepageTabID).Include(Function(a) a.HomepageTabFilters).Include(Function(b) b.HomepageTabSorts).FirstOrDefault
    End Function

    Public Function GetUserView(ByVal userID As String, ByVal userViewID As Integer) As UserView
        ' Both the view id and the owning user id must match, so a view of another user gives
        ' Nothing. The tab, its filters and sorts, and the user are loaded in the same query.
        Return UserViews.Where(Function(t) t.UserViewID = userViewID And t.PTSUserID = userID).Include(Function(a) a.HomepageTab).Include(Function(b) b.HomepageTab.HomepageTabFilters).Include(Function(c) c.HomepageTab.HomepageTabSorts).Include(Function(d) d.PTSUser).FirstOrDefault
    End Function

    ''' <summary>
    ''' Each Status filter row holds a comma-separated list. The result is the union of all lists,
    ''' without repeats, in order of first appearance, or Nothing if any value fails to convert.
    ''' </summary>
    Public Function GetStatusFiltersForHomepageTab(ByVal HomepageTabID As Integer) As List(Of Prescription.PrescriptionStatus)
        Try
            Dim result As New List(Of Prescription.PrescriptionStatus)
            'get filters that apply to this homepagetab
            Dim filters As List(Of String) = HomepageTabFilters.Where(Function(f) f.HomepageTabID = HomepageTabID And f.FieldToFilter = "Status").Select(Function(f) f.Values).ToList
            If filters.Count > 0 Then
                For Each filter As String In filters
                    Dim statuses As String() = Split(filter, ",")
                    For Each status In statuses
                        ' CType from String to the enum parses the text as a number. A piece such
                        ' as "3" converts, while a name or an empty piece from a trailing comma
                        ' throws and sends the method to its Catch.
                        Dim s As Prescription.PrescriptionStatus = CType(status, Prescription.PrescriptionStatus)
                        If Not result.Contains(s) Then
                            result.Add(s)
                        End If
                    Next
                Next
            Else
                'if no status filters have been set then return all statuses
                result.Add(Prescription.PrescriptionStatus.Cancelled)
                result.Add(Prescription.PrescriptionStatus.Collected)
                result.Add(Prescription.PrescriptionStatus.Complete)
                result.Add(Prescription.PrescriptionStatus.Delivered)
                result.Add(Prescription.PrescriptionStatus.Incomplete)
                result.Add(Prescription.PrescriptionStatus.Pending)
                result.Add(Prescription.PrescriptionStatus.Suspended)
                result.Add(Prescription.PrescriptionStatus.WaitingForCollection)
                result.Add(Prescription.PrescriptionStatus.WaitingForDelivery)
            End If
            ' When filters exist, the list holds only the statuses they name. When none exist, it
            ' holds the nine statuses added above.
            Return result
        Catch
            Return Nothing
        End Try
    End Function

End Class
