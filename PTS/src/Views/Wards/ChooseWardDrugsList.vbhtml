@ModelType IEnumerable(Of Drug)
<div class="admin-pick admin-chooser well">
    @For Each d In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@d.DrugID" /> @d.Description</label></div>
    Next
    <div class="checkbox"><label><input type="checkbox" name="stock" checked /> Stock items</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddDrugsToWard", "Wards")" data-pick="drugIds" data-target="#wardDrugs">Add</button>
</div>
