@ModelType IEnumerable(Of PTSUser)
<div class="admin-pick admin-chooser well">
    @For Each u In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@u.Id" /> @u.Name</label></div>
    Next
    <div class="checkbox"><label><input type="checkbox" name="isDefault" /> Their default dispensary</label></div>
    <div class="checkbox"><label><input type="checkbox" name="displayOnHomepage" checked /> Shown on their home page</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddUsersToDispensary", "Dispensaries")" data-pick="userIds" data-target="#dispUsers">Add</button>
</div>
