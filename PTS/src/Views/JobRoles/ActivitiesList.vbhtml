@ModelType List(Of Activity)
@Code
    ' GetJobRole(id, True) lists the activities with no role and those of other roles beside the role's own;
    ' the role's own are those linked to it (read here: the list's JobRoles are not loaded).
    Dim roleId As Integer = ViewBag.jobRoleId
    Dim own As List(Of Integer)
    Using db As New ApplicationDbContext
        own = db.Activities.Where(Function(a) a.JobRoles.Any(Function(r) r.JobRoleID = roleId)).Select(Function(a) a.ActivityID).ToList
    End Using
End Code
<table class="table table-condensed">
    @For Each a In Model.Where(Function(x) own.Contains(x.ActivityID))
        @<tr><td>@a.Description</td><td><button type="button" class="btn btn-link btn-xs" data-url="/JobRoles/RemoveActivityFromJobRole" data-params='{"jobRoleId":@roleId,"activityId":@a.ActivityID}' data-target="#jobRoleActivities">Remove</button></td></tr>
    Next
    @For Each a In Model.Where(Function(x) Not own.Contains(x.ActivityID))
        @<tr class="text-muted"><td>@a.Description</td><td class="small">not this role's</td></tr>
    Next
</table>
