@ModelType List(Of JobRole)
<table class="table table-condensed">
    @For Each r In Model
        @<tr><td>@r.Description</td><td><button type="button" class="btn btn-link btn-xs" data-url="/Activities/RemoveJobRolesFromActivity" data-params='{"activityId":@ViewBag.activityId,"jobRoleId":@r.JobRoleID}' data-target="#activityJobRoles">Remove</button></td></tr>
    Next
</table>
