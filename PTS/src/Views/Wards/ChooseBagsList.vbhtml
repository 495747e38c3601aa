@ModelType IEnumerable(Of Bag)
<div class="admin-pick admin-chooser well">
    @For Each b In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@b.BagID" /> @b.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddBagsToWard", "Wards")" data-pick="bagIds" data-target="#wardBags">Add</button>
</div>
