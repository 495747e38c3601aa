' Adds job-role and status-screen-message queries to the Identity-based context, plus a lookup of
' the prescription-related activities a given job role does not yet have. Both search methods
' follow the same path: a case-insensitive substring filter, a distinct projection of ID and text,
' then key/value pairs built in memory.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

#Region "Job Roles"

    Public Function SearchJobRolesForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' Distinct runs in memory on the anonymous ID/description pairs, so only rows equal in
        ' both fields collapse.
        Return (From a In JobRoles Where a.Description.ToLower.Contains(q.ToLower) Select a.JobRoleID, a.Description).AsEnumerable.Distinct.Select(Function(j) New KeyValuePair(Of String, String)(j.JobRoleID, j.Description)).ToList

    End Function

#End Region

#Region "Activities"
    Public Function getRemainingActivitiesForJobRole(jobRoleId As Integer) As IEnumerable(Of Activity)
        Try
            Dim x = (From a In Activities Where a.PrescriptionRelated = True Select a).ToList()
            ' Except uses Activity's default equality. Both lists are loaded through this context,
            ' so an activity the role already has appears as the same tracked instance in each and
            ' is removed.
            Return x.Except((From j In JobRoles Where j.JobRoleID = jobRoleId Select j).SelectMany(Function(j) j.Activities, Function(j, a) New With {j, a}).Where(Function(ja) ja.j.JobRoleID = jobRoleId).Select(Function(ja) ja.a).ToList)
        Catch ex As Exception
            ' A failure while loading or comparing yields Nothing rather than an empty list, so
            ' callers must check for Nothing.
            Return Nothing
        End Try
    End Function
#End Region

#Region "Status Screen Messages"

    Public Property StatusScreenMessages As DbSet(Of StatusScreenMessage)

    Public Function GetStatusScreenMessage(id As Integer) As StatusScreenMessage
        ' Yields Nothing when no message has this ID.
        Return (From s In StatusScreenMessages Where s.StatusScreenMessageID = id).FirstOrDefault
    End Function

    Public Function GetStatusScreenMessages() As List(Of StatusScreenMessage)
        Return (From s In StatusScreenMessages Order By s.MessageText).ToList
    End Function

    Public Function SearchStatusScreenMessagesForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' The numeric ID becomes the pair's string key, so ID 7 becomes "7".
        Return (From a In StatusScreenMessages Where a.MessageText.ToLower.Contains(q.ToLower) Select a.StatusScreenMessageID, a.MessageText).AsEnumerable.Distinct.Select(Function(s) New KeyValuePair(Of String, String)(s.StatusScreenMessageID, s.MessageText)).ToList

    End Function

#End Region

End Class
