@ModelType List(Of KeyValuePair(Of String, String))
<div class="admin-pick admin-chooser well" data-args='{"allocateToRoleUsers":false}'>
    @For Each u In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@u.Key" /> @u.Value</label></div>
    Next
    @If ViewBag.PickRoles Then
        @<div class="checkbox"><label><input type="checkbox" name="allocateToRoleUsers" /> Also give it to the users of these roles</label></div>
    End If
    <div class="checkbox"><label><input type="checkbox" name="makeDefault" /> Make it their default tab</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AllocateUsersToTab", "HomepageTabs")" data-array="idList:#tabChooser" data-target="@(If(ViewBag.PickRoles, "#tabRoles", "#tabUsers"))">Allocate</button>
</div>
