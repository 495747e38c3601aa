@ModelType IEnumerable(Of Ward)
<div class="admin-pick admin-chooser well">
    @For Each w In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@w.WardID" /> @w.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddWardsToDispensary", "Dispensaries")" data-pick="wardIds" data-target="#dispWards">Add</button>
</div>
