@ModelType List(Of HomepageTab)
<div class="admin-pick admin-chooser well">
    @For Each t In If(Model, New List(Of HomepageTab))
        @<div class="radio"><label><input type="radio" name="homepageTabId" value="@t.HomepageTabID" /> @t.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddUserViewToUser", "Users")" data-target="#userViews">Add</button>
</div>
