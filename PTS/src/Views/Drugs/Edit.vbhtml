@ModelType Drug
@Using Html.BeginForm("Edit", "Drugs", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.DrugID)
    @<p>Code: @Model.DrugID</p>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.ControlledDrug) @Html.DropDownListFor(Function(m) m.ControlledDrug, [Enum].GetValues(GetType(Drug.ControlledDrugCategory)).Cast(Of Drug.ControlledDrugCategory)().Where(Function(c) c <> Drug.ControlledDrugCategory.All).Select(Function(c) New SelectListItem With {.Value = c.ToString(), .Text = PTS.Controllers.PTSShared.GetDisplayName(c)}), New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Strength) @Html.TextBoxFor(Function(m) m.Strength, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.DoseUnits) @Html.TextBoxFor(Function(m) m.DoseUnits, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.MinDoses) @Html.TextBoxFor(Function(m) m.MinDoses, New With {.class = "form-control"})</div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.Discontinued) @Html.DisplayNameFor(Function(m) m.Discontinued)</label></div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.RequiresWitness) @Html.DisplayNameFor(Function(m) m.RequiresWitness)</label></div>
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/Drugs/Delete" data-params='{"id":"@Model.DrugID"}' data-confirm="Delete this drug?" data-clear="1">Delete</button>
    End If
End Using
<h4>GTIN barcodes</h4>
<div id="drugGTINs">@Html.Partial("DrugGTINList", If(Model.GTINs, New List(Of GTIN)))</div>
<div class="form-inline" id="drugGTINNew">
    <input name="GTIN" class="form-control input-sm" placeholder="GTIN" />
    <button type="button" class="btn btn-default btn-sm" data-url="/Drugs/AddGTINToDrug" data-params='{"drugID":"@Model.DrugID"}' data-inputs="#drugGTINNew" data-target="#drugGTINs">Add GTIN</button>
</div>
