@ModelType IEnumerable(Of Printer)
<div class="admin-pick admin-chooser well">
    <select name="printerId" class="form-control">
        @For Each p In Model
            @<option value="@p.PrinterID">@p.Description</option>
        Next
    </select>
    <div class="form-group"><label>Automated default for the prescription type ids (comma-separated)</label><input name="prescriptionTypeIds" class="form-control" /></div>
    <button class="btn btn-primary" data-post="@Url.Action("AddPrintersToDispensary", "Dispensaries")" data-target="#dispPrinters">Add</button>
</div>
