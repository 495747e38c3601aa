@ModelType IEnumerable(Of PTSUser)
<div class="admin-pick admin-chooser well">
    @For Each u In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@u.Id" /> @u.Name</label></div>
    Next
    <div class="checkbox"><label><input type="checkbox" name="isDefault" /> Make it their default ward</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddUsersToWard", "Wards")" data-pick="userIds" data-target="#wardUsers">Add</button>
</div>
