@ModelType List(Of Dispensary)
<div class="admin-pick admin-chooser well">
    @For Each d In Model
        @<div class="radio"><label><input type="radio" name="dispensaryId" value="@d.DispensaryID" /> @d.Description</label></div>
    Next
    @If ViewBag.ShowDefault Then
        @<div class="checkbox"><label><input type="checkbox" name="isDefault" @(If(ViewBag.IsDefault, "checked", "")) /> Their default dispensary</label></div>
    End If
    <div class="checkbox"><label><input type="checkbox" name="displayOnHomepage" checked /> Shown on their home page</label></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddDispensaryToUser", "Users")" data-target="#userDispensaries">Add</button>
</div>
