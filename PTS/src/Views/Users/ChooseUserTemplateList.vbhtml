@ModelType List(Of PTSUser)
<div class="admin-pick admin-chooser well">
    <label>Job role template</label>
    @For Each t In Model
        @<div class="radio"><label><input type="radio" name="UserTemplate" value="@t.JobRoleID" /> @t.Name</label></div>
    Next
    @If ViewBag.isReset Then
        @<button class="btn btn-primary" data-post="@Url.Action("ResetHomepageTabs", "Users")" data-confirm="Replace the user's homepage tabs with the template's?">Reset homepage tabs</button>
        @<button class="btn btn-primary" data-post="@Url.Action("ResetPermissions", "Users")" data-confirm="Replace the user's permissions with the template's?">Reset permissions</button>
    Else
        @<div class="form-group"><label>Default dispensary (dispensary staff)</label>@Html.DropDownList("defaultdispensary", DirectCast(ViewBag.dispensaries, SelectList), New With {.class = "form-control"})</div>
        @<div class="form-group"><label>Default ward (ward staff)</label>@Html.DropDownList("defaultward", DirectCast(ViewBag.wards, SelectList), New With {.class = "form-control"})</div>
        @<div class="form-group"><label>Password</label><input type="password" name="password" class="form-control" /></div>
        @<button class="btn btn-primary" data-post="@Url.Action("Create", "Users")">Create</button>
    End If
</div>
