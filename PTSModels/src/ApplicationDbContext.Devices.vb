' Extends the Identity-based context with queries that search users holding a controlled-drug
' claim, list key handover entries for a ward or dispensary, and run a stored procedure for a
' homepage tab. It also registers delivery or scanner devices. The user search filters in the
' database and then refines the results in memory. Device registration checks for an existing ID
' before adding and saving, using the Devices and Scanners sets declared below.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Matches non-template users whose name contains q, ignoring case, and who hold a claim of
    ''' type CDpermission whose value is in CDPermissionValues.
    ''' </summary>
    Public Function SearchWardStockUsers(q As String, CDpermission As String, CDPermissionValues As String()) As IEnumerable(Of KeyValuePair(Of String, String))
        Try
            Dim foundUsers As List(Of PTSUser) = Users _
               .Where(Function(u) Not u.IsTemplate _
                                   And u.Name.ToLower.Contains(q.ToLower) _
                                   And u.Claims.Any(Function(c) c.ClaimType = CDpermission And CDPermissionValues.Contains(c.ClaimValue))) _
               .ToList
            If Not IsNothing(foundUsers) AndAlso foundUsers.Count > 0 Then
                ' Keeps only users with an ISGENERIC claim of "False", so users with no ISGENERIC
                ' claim are dropped; Distinct removes repeats from the user-claim join.
                foundUsers = (From a In foundUsers, c In a.Claims
                              Where c.ClaimType = "ISGENERIC" And c.ClaimValue = "False"
                              Select a).Distinct.ToList
                If foundUsers.Count > 0 Then
                    Return foundUsers.Select(Function(a) New KeyValuePair(Of String, String)(a.Id, a.Name)).Distinct.ToList
                End If
                ' No match and any exception (see the Catch) both return Nothing rather than an
                ' empty list, so callers must check for Nothing.
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "Conditional"
    ''' <summary>
    ''' Both date bounds are inclusive; if ToDate is midnight, an entry at 09:00 that same day falls
    ''' outside the range.
    ''' </summary>
    Public Function GetCDKeyHandoverEntries(WardId As Integer, FromDate As Date, ToDate As Date, Optional IsDispensary As Boolean = False) As List(Of CDKeyHandoverEntry)
        ' When true, WardId is compared with DispensaryID and the Dispensary navigation is loaded
        ' instead of Ward.
        If IsDispensary Then
            Return CDKeyHandoverEntries _
               .Where(Function(r) r.DispensaryID = WardId _
                                   And r.HandoverDate >= FromDate _
                                   And r.HandoverDate <= ToDate) _
               .Include(Function(a) a.Dispensary).Include(Function(b) b.Giver).Include(Function(c) c.Recipient) _
               .OrderByDescending(Function(a) a.HandoverDate).ToList
        Else
            Return CDKeyHandoverEntries _
               .Where(Function(r) r.WardID = WardId _
                                   And r.HandoverDate >= FromDate _
                                   And r.HandoverDate <= ToDate) _
               .Include(Function(a) a.Ward).Include(Function(b) b.Giver).Include(Function(c) c.Recipient) _
               .OrderByDescending(Function(a) a.HandoverDate).ToList
        End If

    End Function

#End Region

    Public Overridable Function GetTransactionsForHomepageTab(homepagetabID As Integer, userID As String) As List(Of TransactionSearchResult)
        Dim homepageTabParam As New SqlParameter("@homepageTabID", homepagetabID)
        Dim userParam As New SqlParameter("@userID", userID)
        ' The 120-second timeout is set on the context's Database, so later commands on this
        ' context instance also use it.
        Database.CommandTimeout = 120
        Return Database.SqlQuery(Of TransactionSearchResult)("GetTransactionsForHomepageTab @homepageTabID, @userID", homepageTabParam, userParam).ToList
    End Function

#Region "DeviceTracking"

    ''' <summary>
    ''' An appType not handled by either Case returns 0, the default Integer value.
    ''' </summary>
    Function GetNumberOfDevices(appType As Device.appTypes) As Integer
        Select Case appType
            Case Device.appTypes.DeliveryApp
                Return Devices.Select(Function(d) d).Count
            Case Device.appTypes.ScannerApp
                Return Scanners.Select(Function(d) d).Count
        End Select

    End Function
    ''' <summary>
    ''' Returns True only when the ID was new and the row was saved; an existing ID, or an appType
    ''' not handled by either Case, returns False.
    ''' </summary>
    Public Function AddDevice(DeviceID As String, appType As Device.appTypes) As Boolean
        Select Case appType
            Case Device.appTypes.DeliveryApp
                If Devices.Where(Function(d) d.DeviceID = DeviceID).Count = 0 Then
                    Dim testDevice As New Device
                    testDevice.DeviceID = DeviceID
                    Devices.Add(testDevice)
                    SaveChanges()
                    Return True
                Else
                    Return False
                End If
            Case Device.appTypes.ScannerApp
                If Scanners.Where(Function(s) s.DeviceID = DeviceID).Count = 0 Then
                    Dim testScanner As New Scanner
                    testScanner.DeviceID = DeviceID
                    Scanners.Add(testScanner)
                    SaveChanges()
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function


#End Region
    Public Property Devices As DbSet(Of Device)
    Public Property Scanners As DbSet(Of Scanner)

End Class
