@ModelType List(Of PrescriptionType)
<div class="admin-pick admin-chooser well">
    @For Each t In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@t.PrescriptionTypeID" /> @t.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddTypesToBag", "Bags")" data-pick="typeIds" data-target="#bagTypes">Add</button>
</div>
