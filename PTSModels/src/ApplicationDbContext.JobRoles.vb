' Queries and shapes job-role data on the identity database context. It searches activities by
' description, lists the job roles not yet linked to an activity, loads one job role for display
' and runs the archive stored procedure. GetJobRole eager-loads the role's activities and
' permissions, re-sorts those collections in place and can widen the activity list. It then copies
' claims and user views from the user details returned for the key "TEMPLATE" followed by the role
' id.
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Data.Entity


Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Function SearchActivitiesForUser(userId As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))
        'get all activities whose description matches the search parameter
        Dim result = From a In Me.Activities Where a.Description.ToLower.Contains(q.ToLower)
                     Select New With {a.ActivityID, a.Description}
        ' Distinct compares key and value together, so repeated id/description pairs collapse to
        ' one entry.
        Return result.AsEnumerable.Select(Function(x) New KeyValuePair(Of String, String)(x.ActivityID, x.Description)).Distinct.ToList
    End Function

    Public Function getRemainingJobRolesForActivity(activityId As Integer) As IEnumerable(Of JobRole)
        Try
            Dim allJobRoles = JobRoles.ToList
            Dim options As List(Of JobRole)
            'get job roles of save options
            options = (From a In Me.Activities
                       From j In a.JobRoles
                       Where a.ActivityID = activityId
                       Select j).ToList
            If IsNothing(options) Then
                Return (allJobRoles)
            Else
                ' Contains compares entity instances. The context tracks both lists, so the same
                ' role is the same object in each. For example, with roles 1, 2 and 3 and the
                ' activity linked to 2, the result is roles 1 and 3.
                Dim remainingOptions = allJobRoles.Where(Function(q) options.Contains(q) = False).ToList
                Return (remainingOptions)
            End If
        Catch ex As Exception
            'pass the error on to the caller
            Throw
        End Try

    End Function

    Public Function ArchiveEvents(Optional prescriptionId As Object = 0) As Boolean
        Try
            ' When no id is given, the default 0 is passed to the procedure.
            Dim param1 As New SqlClient.SqlParameter("@prescriptionId", prescriptionId)
            ' The 120-second timeout stays on this context's Database for any later commands too.
            Database.CommandTimeout = 120
            Me.Database.ExecuteSqlCommand("ArchiveEvents @prescriptionId", param1)
            Return (True)
        Catch ex As Exception
            'do nothing
            Return False
        End Try
    End Function

    Public Property JobRoles As DbSet(Of JobRole)


    Public Function GetJobRole(id As Integer, Optional showNoRoleActivities As Boolean = False) As JobRole

        ' The related Note and PrescriptionType are loaded eagerly so the sorts below can read
        ' them.
        Dim role = JobRoles.Where(Function(j) j.JobRoleID = id) _
                           .Include(Function(a) a.Activities) _
                           .Include(Function(b) b.NoteRolePermissions) _
                           .Include(Function(c) c.NoteRolePermissions.Select(Function(n) n.Note)) _
                           .Include(Function(d) d.PrescriptionTypeRolePermissions) _
                           .Include(Function(c) c.PrescriptionTypeRolePermissions.Select(Function(n) n.PrescriptionType)) _
                           .FirstOrDefault
        If Not IsNothing(role.PrescriptionTypeRolePermissions) Then
            Dim options = role.PrescriptionTypeRolePermissions
            Dim orderedoptions = options.OrderBy(Function(a) a.PrescriptionType.Description).ToList
            ' Clearing and re-adding in sorted order makes the navigation collection enumerate by
            ' prescription type description.
            role.PrescriptionTypeRolePermissions.Clear()
            For Each o In orderedoptions
                role.PrescriptionTypeRolePermissions.Add(o)
            Next
        End If

        If Not IsNothing(role.NoteRolePermissions) Then
            ' Permissions without a Note are dropped from the collection as well as sorted.
            Dim options = role.NoteRolePermissions.Where(Function(n) Not IsNothing(n.Note)).OrderBy(Function(a) a.Note.AbbreviatedText).ToList
            role.NoteRolePermissions.Clear()
            For Each o In options
                role.NoteRolePermissions.Add(o)
            Next
        End If

        ' Activities linked to no role are added first. Activities linked to any other role
        ' follow, skipped when the same instance is already present.
        If showNoRoleActivities Then
            Dim acts = (From a In Me.Activities Where a.JobRoles.Count = 0).ToList
            If Not IsNothing(acts) Then

                If IsNothing(role.Activities) Then
                    role.Activities = New List(Of Activity)
                End If
                For Each act In acts
                    role.Activities.Add(act)
                Next
            End If
            acts = Nothing
            Dim allowedoptions = (From a In Me.Activities From r In a.JobRoles Where r.JobRoleID <> id Select a).Distinct.ToList
            If Not IsNothing(allowedoptions) Then
                If IsNothing(role.Activities) Then
                    role.Activities = New List(Of Activity)
                End If
                For Each act In allowedoptions
                    Dim option1 = act
                    If (From a In role.Activities Where a Is option1).Count = 0 Then
                        role.Activities.Add(option1)
                    End If
                Next
            End If
        End If

        ' The activity list ends up sorted by description, whether or not extra activities were
        ' added.
        role.Activities = role.Activities.OrderBy(Function(r) r.Description).ToList

        Dim userValues = GetUserDetails("TEMPLATE" & role.JobRoleID.ToString, False)
        If Not IsNothing(userValues) Then
            For Each claim In DirectCast(userValues, IdentityUser).Claims
                ' Each copied claim keeps the template user's UserId.
                role.Claims.Add(New IdentityUserClaim() With {.ClaimType = claim.ClaimType, .ClaimValue = claim.ClaimValue, .UserId = claim.UserId})
            Next
            For Each u In userValues.UserViews
                role.UserViews.Add(GetUserView(DirectCast(userValues, IdentityUser).Id, u.UserViewID))
            Next
        End If

        Return (role)
    End Function

    Public Function GetJobRoles(Optional excludeids() As Integer = Nothing) As List(Of JobRole)

        If IsNothing(excludeids) Then
            Return JobRoles.OrderBy(Function(j) j.Description).ToList
        Else
            Return JobRoles.Where(Function(j) Not excludeids.Any(Function(x) x = j.JobRoleID)).OrderBy(Function(j) j.Description).ToList
        End If

    End Function

End Class
