@ModelType IEnumerable(Of JobRole)
@For Each r In Model
    @<div class="checkbox"><label><input type="checkbox" name="jobRoleIds" value="@r.JobRoleID" /> @r.Description</label></div>
Next
