@ModelType List(Of Ward)
<div class="admin-pick admin-chooser well">
    @For Each w In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@w.WardID" /> @w.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddWardsToBag", "Bags")" data-pick="wardIds" data-target="#bagWards">Add</button>
</div>
