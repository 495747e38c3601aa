@ModelType IEnumerable(Of Drug)
<div class="admin-pick admin-chooser well">
    @For Each d In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@d.DrugID" /> @d.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddDrugsToDispensary", "Dispensaries")" data-pick="drugIds" data-target="#dispDrugs">Add</button>
</div>
