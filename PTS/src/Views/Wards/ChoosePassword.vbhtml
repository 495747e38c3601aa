@ModelType IEnumerable(Of Dispensary)
<div class="admin-pick admin-chooser">
    <h3>New ward</h3>
    <div class="form-group"><label>Name</label><input name="WardName" class="form-control" /></div>
    <label>Dispensaries (and the automated default)</label>
    @For Each d In Model
        @<div><label class="checkbox-inline"><input type="checkbox" class="pick" value="@d.DispensaryID" /> @d.Description</label>
            <label class="radio-inline"><input type="radio" name="DefaultDispensaryID" value="@d.DispensaryID" /> default</label></div>
    Next
    <div class="checkbox"><label><input type="checkbox" name="CreateUser" /> Create a ward user</label></div>
    <div class="form-group"><label>Template</label>
        <select name="UsersTemplate" class="form-control">
            @For Each t As PTSUser In ViewBag.templateList
                @<option value="@t.Id">@t.Name</option>
            Next
        </select></div>
    <div class="form-group"><label>Password</label><input type="password" name="UsersPassword" class="form-control" /></div>
    <button class="btn btn-primary" data-post="@Url.Action("Create")" data-pick="DispensaryIds">Create</button>
</div>
