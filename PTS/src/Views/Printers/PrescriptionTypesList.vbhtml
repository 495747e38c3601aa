@ModelType IEnumerable(Of PrescriptionType)
@For Each t In Model
    @<div class="checkbox"><label><input type="checkbox" name="prescriptionTypeIds" value="@t.PrescriptionTypeID" /> @t.Description</label></div>
Next
