@ModelType RegimenItemViewModel
<form id="regimenItemForm" class="well well-sm">
    <div class="row">
        <div class="col-sm-4 form-group"><label>Type</label>@Html.DropDownListFor(Function(m) m.PrescriptionTypeID, CType(ViewBag.PrescriptionTypes, SelectList), New With {.class = "form-control"})</div>
        <div class="col-sm-4 form-group"><label>Drug (code)</label>@Html.TextBoxFor(Function(m) m.DrugID, New With {.class = "form-control"})</div>
        <div class="col-sm-4 form-group"><label>Doses</label>@Html.TextBoxFor(Function(m) m.Doses, New With {.class = "form-control"})</div>
        <div class="col-sm-4 form-group"><label>Requested</label>@Html.TextBox("Requested", Model.Requested.ToString("yyyy-MM-dd HH:mm"), New With {.class = "form-control"})</div>
        <div class="col-sm-4 form-group"><label>Target completion</label>@Html.TextBox("TargetCompletionTime", Model.TargetCompletionTime.ToString("yyyy-MM-dd HH:mm"), New With {.class = "form-control"})</div>
    </div>
    <button type="button" class="btn btn-primary" data-action="regimenItemSave">Add to regimen</button>
</form>
