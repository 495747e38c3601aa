@ModelType IEnumerable(Of PrescriptionType)
<div class="admin-pick admin-chooser well">
    @For Each t In Model
        @<div class="checkbox"><label><input type="checkbox" class="pick" value="@t.PrescriptionTypeID" /> @t.Description</label></div>
    Next
    <button class="btn btn-primary" data-post="@Url.Action("AddPrescriptionTypesToDispensary", "Dispensaries")" data-pick="prescriptionTypeIds" data-target="#dispTypes">Add</button>
</div>
