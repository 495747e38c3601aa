' Builds the per-user selection lists from this context's entity sets: activities as
' key/description pairs, non-prescription activities matched to the user's job role, wards, and
' prescription types the user's job role is permitted to use. Each method runs its own queries
' against the context, and no state is kept between calls.
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Keys are activity IDs. With IncludeWaitingFor, each activity yields a plain key "ID:0", and
    ''' activities above ID 1 also yield a "waiting for" key "ID:1". IncludeBookingIn only decides
    ''' whether activity ID 1 is kept.
    ''' </summary>
    Public Function getActivitiesForUser(UserID As String, Optional IncludeWaitingFor As Boolean = False, Optional IncludeBookingIn As Boolean = True, Optional IncludeNonPrescription As Boolean = False) As IEnumerable(Of KeyValuePair(Of String, String))
        Try
            Dim activityList As New List(Of KeyValuePair(Of String, String))
            Dim mainActivities As IEnumerable(Of KeyValuePair(Of String, String))
            Dim waitingForActivities As IEnumerable(Of KeyValuePair(Of String, String))
            If IncludeWaitingFor Then
                If IncludeBookingIn Then
                    ' ToList runs the query first, so the KeyValuePair construction and string
                    ' concatenation happen in memory rather than in the database query.
                    mainActivities = (From act In Activities Where act.PrescriptionRelated = True).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString & ":0", a.Description))
                Else
                    mainActivities = (From act In Activities Where act.PrescriptionRelated = True And act.ActivityID > 1).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString & ":0", a.Description))
                End If
                activityList.AddRange(mainActivities)
                ' Waiting-for entries always leave out ID 1, whatever IncludeBookingIn says. Their
                ' text is the resource prefix, a space, then the description.
                waitingForActivities = (From act In Activities Where act.ActivityID > 1 And act.PrescriptionRelated = True).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString & ":1", My.Resources.DisplayResources.WaitingFor & " " & a.Description))
                activityList.AddRange(waitingForActivities)
                ' The sort is by key string, so each activity's ":0" and ":1" entries sit next to
                ' each other. The order is textual, not numeric: IDs 2 and 10 give "10:0", "10:1",
                ' "2:0", "2:1".
                activityList = (From a In activityList Order By a.Key Select a).ToList
            Else
                If IncludeBookingIn Then
                    If IncludeNonPrescription Then
                        mainActivities = (From act In Activities Select act).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString, a.Description))
                    Else
                        mainActivities = (From act In Activities Where act.PrescriptionRelated = True).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString, a.Description))
                    End If
                ElseIf IncludeNonPrescription Then
                    ' Non-prescription activities are included here but ID 1 is not, so every
                    ' activity except ID 1 is returned.
                    mainActivities = (From act In Activities Where act.ActivityID > 1).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString, a.Description))
                Else
                    mainActivities = (From act In Activities Where act.PrescriptionRelated = True And act.ActivityID > 1).ToList.Select(Function(a) New KeyValuePair(Of String, String)(a.ActivityID.ToString, a.Description))
                End If
                activityList.AddRange(mainActivities)
                ' Without waiting-for entries, the list is ordered by description instead of key.
                activityList = (From a In activityList Order By a.Value Select a).ToList
            End If
            Return activityList
        Catch ex As Exception
            ' Any failure is passed on to the caller with its original stack trace.
            Throw
        End Try
    End Function

    Public Function GetNonPrescriptionRelatedActivitiesForUser(userId As String) As List(Of Activity)
        Dim user As PTSUser = GetUserDetails(userId, False)
        Dim activityList As New List(Of Activity)
        ' Joins each non-prescription activity to its JobRoles and keeps those linked to the
        ' user's job role.
        activityList.AddRange(From act In Activities, role In act.JobRoles Where role.JobRoleID = user.JobRoleID And act.PrescriptionRelated = False Select act)
        ' Activities with no job roles at all are open to every user, so they are added whatever
        ' the user's role.
        activityList.AddRange(From act In Activities Where act.PrescriptionRelated = False And act.JobRoles.Count = 0)
        ' The two sets cannot overlap. Distinct only collapses an activity that the join returned
        ' more than once.
        activityList = activityList.Distinct.ToList
        Return activityList
    End Function

    Public Function GetWardListForUser(UserID As String, Optional wardsWithStockListOnly As Boolean = False) As IEnumerable(Of Ward)
        Return GetWardsForUser(UserID, wardsWithStockListOnly)
    End Function

    Public Function getPrescriptionTypeListForUser(UserID As String, Optional Permission As PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions = PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.View, Optional ActiveOnly As Boolean = False, Optional DispensaryID As Integer = 0) As IEnumerable(Of PrescriptionType)
        ' If no user matches, JobRoleID falls back to 0, so only permission rows for job role 0
        ' are found.
        Dim userJobRoleID As Integer = (From u In Users Where u.Id = UserID Select u.JobRoleID).FirstOrDefault
        ' The enum is compared numerically, so asking for View also returns types the role holds
        ' at any higher-valued permission.
        Dim prescriptionTypes As List(Of PrescriptionType) = (From p In PrescriptionTypeRolePermissions Where p.JobRoleID = userJobRoleID And p.Permission >= Permission Select p.PrescriptionType).ToList
        If ActiveOnly Then
            ' Walks backwards so that removing an item does not shift the indexes still to be
            ' checked.
            For i As Integer = prescriptionTypes.Count - 1 To 0 Step -1
                If Not prescriptionTypes(i).Active Then
                    prescriptionTypes.Remove(prescriptionTypes(i))
                End If
            Next
        End If
        ' A DispensaryID of zero or less turns off the dispensary filter.
        If DispensaryID > 0 Then
            For i As Integer = prescriptionTypes.Count - 1 To 0 Step -1
                If prescriptionTypes(i).Dispensaries.Where(Function(d) d.DispensaryID = DispensaryID).Count = 0 Then
                    prescriptionTypes.Remove(prescriptionTypes(i))
                End If
            Next
        End If
        ' The result is sorted by description after all filtering.
        Return prescriptionTypes.OrderBy(Function(p) p.Description).ToList
    End Function

End Class
