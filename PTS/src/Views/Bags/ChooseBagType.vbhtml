@ModelType List(Of String)
<div class="admin-pick admin-chooser">
    <h3>Type description of the ticked bags</h3>
    <div class="form-group"><input name="typeDescription" class="form-control" list="bagTypeList" />
        <datalist id="bagTypeList">
            @For Each d In Model
                @<option value="@d"></option>
            Next
        </datalist></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddTypesToBags", "Bags")" data-array="bagIds:#adminResults" data-then="none">Set</button>
</div>
