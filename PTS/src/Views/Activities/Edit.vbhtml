@ModelType Activity
@Code
    ViewBag.activityId = Model.ActivityID
End Code
@Using Html.BeginForm("Edit", "Activities", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.ActivityID)
    @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Colour) @Html.TextBoxFor(Function(m) m.Colour, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.TargetElapsedMins) @Html.TextBoxFor(Function(m) m.TargetElapsedMins, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.ChartOrder) @Html.TextBoxFor(Function(m) m.ChartOrder, New With {.class = "form-control"})</div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.PrescriptionRelated) @Html.DisplayNameFor(Function(m) m.PrescriptionRelated)</label></div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.Instant) @Html.DisplayNameFor(Function(m) m.Instant)</label></div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.CheckNoOfItems) @Html.DisplayNameFor(Function(m) m.CheckNoOfItems)</label></div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.ShowOnErrorRecordings) @Html.DisplayNameFor(Function(m) m.ShowOnErrorRecordings)</label></div>
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.CanDelete Then
        @<button type="button" class="btn btn-danger" data-url="/Activities/Delete" data-params='{"id":@Model.ActivityID}' data-confirm="Delete this activity?" data-clear="1">Delete</button>
    End If
End Using
<h4>Job roles</h4>
<div id="activityJobRoles">@Html.Partial("JobRolesList", If(Model.JobRoles, New List(Of JobRole)))</div>
<button type="button" class="btn btn-default btn-sm" data-url="/Activities/GetJobRolesChooser?activityId=@Model.ActivityID" data-method="GET" data-target="#activityJobRoleChooser">Choose job roles...</button>
<div id="activityJobRoleChooser"></div>
<button type="button" class="btn btn-default btn-sm" data-url="/Activities/AddJobRolesToActivity" data-params='{"activityId":@Model.ActivityID}' data-inputs="#activityJobRoleChooser" data-csv="jobRoleIds" data-target="#activityJobRoles">Add chosen job roles</button>
