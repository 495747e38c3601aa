@ModelType JobRole
@Code
    ViewBag.jobRoleId = Model.JobRoleID
End Code
@Using Html.BeginForm("Edit", "JobRoles", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.JobRoleID)
    @<div class="form-group"><label for="Description">Description</label> @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<h4>Permissions (template user TEMPLATE@(Model.JobRoleID))</h4>
    For i = 0 To Model.Claims.Count - 1
        @<div class="row"><label class="col-sm-6">@Model.Claims(i).ClaimType</label>
            <div class="col-sm-6">@Html.Hidden("Claims[" & i & "].ClaimType", Model.Claims(i).ClaimType) @Html.TextBox("Claims[" & i & "].ClaimValue", Model.Claims(i).ClaimValue, New With {.class = "form-control input-sm"})</div></div>
    Next
    @<h4>Notes</h4>
    For i = 0 To Model.NoteRolePermissions.Count - 1
        Dim p = Model.NoteRolePermissions(i)
        @<div class="row"><label class="col-sm-6">@(If(p.Note Is Nothing, p.NoteID.ToString(), p.Note.AbbreviatedText))</label>
            <div class="col-sm-6">@Html.Hidden("NoteRolePermissions[" & i & "].NoteRolePermissionID", p.NoteRolePermissionID) @Html.Hidden("NoteRolePermissions[" & i & "].NoteID", p.NoteID) @Html.Hidden("NoteRolePermissions[" & i & "].JobRoleID", p.JobRoleID)
            @Html.DropDownList("NoteRolePermissions[" & i & "].Permission", EnumHelper.GetSelectList(GetType(NoteRolePermission.NoteRolePermissions), p.Permission), New With {.class = "form-control input-sm"})</div></div>
    Next
    @<h4>Prescription types</h4>
    For i = 0 To Model.PrescriptionTypeRolePermissions.Count - 1
        Dim p = Model.PrescriptionTypeRolePermissions(i)
        @<div class="row"><label class="col-sm-6">@(If(p.PrescriptionType Is Nothing, p.PrescriptionTypeID.ToString(), p.PrescriptionType.Description))</label>
            <div class="col-sm-6">@Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].PrescriptionTypeRolePermissionID", p.PrescriptionTypeRolePermissionID) @Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].PrescriptionTypeID", p.PrescriptionTypeID) @Html.Hidden("PrescriptionTypeRolePermissions[" & i & "].JobRoleID", p.JobRoleID)
            @Html.DropDownList("PrescriptionTypeRolePermissions[" & i & "].Permission", EnumHelper.GetSelectList(GetType(PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions), p.Permission), New With {.class = "form-control input-sm"})</div></div>
    Next
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/JobRoles/Delete" data-params='{"id":@Model.JobRoleID}' data-confirm="Delete this job role and its template user?" data-clear="1">Delete</button>
    End If
End Using
<h4>Activities</h4>
<div id="jobRoleActivities">@Html.Partial("ActivitiesList", If(Model.Activities, New List(Of Activity)))</div>
<button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/GetActivitiesChooser?jobRoleId=@Model.JobRoleID" data-method="GET" data-target="#jobRoleActivityChooser">Choose activities...</button>
<div id="jobRoleActivityChooser"></div>
<button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/AddActivitiesToJobrole" data-params='{"jobRoleId":@Model.JobRoleID}' data-inputs="#jobRoleActivityChooser" data-csv="activityIds" data-target="#jobRoleActivities">Add chosen activities</button>
<h4>Users of this role</h4>
<div id="jobRoleReapply">
    <button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/GetUsersChooser?roleIds=@Model.JobRoleID" data-method="GET" data-target="#jobRoleUsers">Choose users...</button>
    <div id="jobRoleUsers"></div>
    <label class="checkbox-inline">@Html.CheckBox("updateViews") Homepage tabs</label> <label class="checkbox-inline">@Html.CheckBox("updatePermissions") Permissions</label>
    <button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/ReapplyRoles" data-inputs="#jobRoleReapply">Reapply this role to the chosen users</button>
</div>
<h4>Other job roles</h4>
<button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/GetJobRolesChooser?showResetPanel=true&amp;excludeIds=@Model.JobRoleID" data-method="GET" data-target="#jobRoleReset">Choose job roles...</button>
<div id="jobRoleReset"></div>
<button type="button" class="btn btn-default btn-sm" data-url="/JobRoles/ResetRoles" data-params='{"roleTemplateId":@Model.JobRoleID}' data-inputs="#jobRoleReset">Give the chosen roles this role's settings</button>
