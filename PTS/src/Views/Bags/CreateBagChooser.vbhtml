@ModelType IEnumerable(Of Ward)
<div class="admin-pick admin-chooser">
    <h3>New bags</h3>
    <label>Wards</label>
    @For Each w In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@w.WardID" /> @w.Description</label></div>
    Next
    <div class="checkbox"><label><input type="checkbox" name="multiWardBags" /> One bag for all the chosen wards</label></div>
    <div class="form-group"><label>Number of bags</label><input name="noOfBags" value="1" class="form-control" /></div>
    <div class="form-group"><label>Prescription types</label>
        <select name="typelist" multiple class="form-control">
            @For Each t As PrescriptionType In ViewBag.PrescriptionTypes
                @<option value="@t.PrescriptionTypeID">@t.Description</option>
            Next
        </select></div>
    <div class="form-group"><label>Type description</label><input name="typedescription" class="form-control" list="bagTypes" />
        <datalist id="bagTypes">
            @For Each d As String In ViewBag.typeslist
                @<option value="@d"></option>
            Next
        </datalist></div>
    <button class="btn btn-primary" data-post="@Url.Action("Create")" data-pick="wardlist" data-then="none">Create</button>
</div>
