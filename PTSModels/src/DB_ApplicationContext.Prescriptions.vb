' Finds prescriptions requested within the last few days that match a query and returns them as
' simplified API objects the calling user may see. The user's details supply two things: the
' progress-bar flag, returned by reference, and the dispensaries or wards used to narrow the
' results. Numeric queries match prescription ID, ticket number and local or national patient IDs.
' Other text also matches the patient's full name and the current ward description.
Imports System.Data.Entity
Imports System.Linq.Dynamic
Imports System.Transactions
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.VisualBasic.Strings
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Core.Objects
Imports System.Web.Hosting
Imports System.Data.Entity.Validation
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Security.Claims
Imports PTS.Models
Imports System.DirectoryServices.AccountManagement
Imports System.Web
Imports System.Web.Script.Serialization

Partial Public Class ApplicationDbContext

    Inherits IdentityDbContext(Of PTSUser)


    Public Function PrescriptionSearch(ByVal userid As String, ByVal query As String, ByRef showProgressbars As Boolean, Optional ByVal noOfDays As Integer = 2) As List(Of SimplePrescriptionAPI)

        Dim Result As List(Of SimplePrescriptionAPI)
        Dim FilteredPrescriptions As List(Of Prescription)


        Dim userWithViews = Me.GetUserDetails(userid, False)
        ' The flag is taken from the first default view's homepage tab. If the user has no default
        ' view it becomes False.
        showProgressbars = userWithViews.UserViews.Where(Function(t) t.IsDefault).Select(Function(t) t.HomepageTab.ShowProgressBar).FirstOrDefault()
        Dim FoundPrescriptions As New List(Of SimplePrescriptionAPI)
        ' The window keeps the time of day: for example, noOfDays 2 at 14:00 starts the search at
        ' 14:00 two days earlier.
        Dim datestart = DateAdd(DateInterval.Day, -noOfDays, Date.Now)


        If IsNumeric(query) Then
            ' Values above the Int32 maximum cannot pass through CInt, so the ticket-number
            ' comparison is skipped here and only ID fields are searched.
            If CDbl(query) > 2147483647 Then
                FilteredPrescriptions = (From p In Me.Prescriptions From a In p.Patients Where ((p.Requested >= datestart) And
                    ((p.PrescriptionID.ToString.Contains(query) Or
                    a.LocalID.Contains(query)) Or
                    a.NationalID.Contains(query)))
                                         Select p).Distinct.AsNoTracking.OrderBy(Function(o) o.Requested).ToList


            Else ' numeric
                FilteredPrescriptions = Me.Prescriptions.Where(Function(p) ((p.Requested >= datestart) And
                    (p.PrescriptionID.ToString.Contains(query) Or p.TicketNumber = CInt(query)))).Distinct.AsNoTracking.ToList

                ' Matches on prescription ID or ticket number come first, sorted by ticket and
                ' then by request time.
                FilteredPrescriptions = FilteredPrescriptions.OrderBy(Function(p) p.TicketNumber).ThenBy(Function(p) p.Requested).ToList

                ' Patient-ID matches are appended after them, sorted by request time. Any
                ' prescription already found by ID or ticket is excluded, so the list has no
                ' duplicates.
                FilteredPrescriptions.AddRange((From p In Me.Prescriptions From a In p.Patients Where ((p.Requested >= datestart) And
                    (a.LocalID.Contains(query) Or
                    a.NationalID.Contains(query)))
                                                Select p).Distinct.AsNoTracking.OrderBy(Function(o) o.Requested).ToList.Where(Function(o) Not FilteredPrescriptions.Any(Function(f) f.PrescriptionID = o.PrescriptionID)).ToList)

            End If '  end numeric but large number (test for LocalID, and NationalID)
        Else                      '' Not Numeric!
            FilteredPrescriptions = (From p In Me.Prescriptions From a In p.Patients Where (p.Requested >= datestart And
                                          ((((p.PrescriptionID.ToString.Contains(query) Or
                                               (a.Forename & " " & a.FamilyName).Contains(query)) Or
                                               a.LocalID.Contains(query)) Or
                                              a.NationalID.Contains(query)) Or p.CurrentWard.Description.Contains(query)))
                         Select p).Distinct.AsNoTracking.OrderBy(Function(o) o.Requested).ToList


        End If


        Try

            ' Only a DISPENSARYSTAFF claim equal to "True" selects dispensary filtering; any other
            ' value or no claim falls back to the user's wards. This filtering runs in memory on
            ' the already-loaded list.
            If userWithViews.Claims.Where(Function(c) c.ClaimType = "DISPENSARYSTAFF").Select(Function(c) c.ClaimValue).FirstOrDefault = "True" Then
                Dim DispensaryIDs As List(Of Integer) = userWithViews.UserDispensaries.Select(Function(d) d.Dispensary.DispensaryID).ToList
                FilteredPrescriptions = FilteredPrescriptions.Where(Function(p) DispensaryIDs.Contains(p.Dispensary.DispensaryID)).ToList
            Else

                Dim WardIDs As List(Of Integer) = userWithViews.UserWards.Select(Function(d) d.Ward.WardID).ToList
                FilteredPrescriptions = FilteredPrescriptions.Where(Function(p) WardIDs.Contains(p.CurrentWard.WardID)).ToList

            End If 'check if user is WardStaff, or DispensaryStaff - allow for dispensary staff members who are also ward staff


            If FilteredPrescriptions.Count > 0 Then
                ' Converted entries are appended to FoundPrescriptions using the FullName display
                ' resource.
                AddSimplePrescriptionsFromList(FilteredPrescriptions, FoundPrescriptions, My.Resources.DisplayResources.FullName)


            End If

            Result = FoundPrescriptions
        Catch ex As Exception
            ' A failure during filtering or conversion returns Nothing rather than an empty list,
            ' so callers must handle both. Exceptions from the queries above the Try still
            ' propagate.
            Result = Nothing
        End Try
        Return Result

    End Function
End Class
