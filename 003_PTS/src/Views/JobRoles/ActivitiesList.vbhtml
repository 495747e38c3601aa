@ModelType List(Of Activity)
<table class="table table-condensed">
    @For Each a In Model
        @<tr><td>@a.Description</td><td><button type="button" class="btn btn-link btn-xs" data-url="/JobRoles/RemoveActivityFromJobRole" data-params='{"jobRoleId":@ViewBag.jobRoleId,"activityId":@a.ActivityID}' data-target="#jobRoleActivities">Remove</button></td></tr>
    Next
</table>
