@ModelType CostCentre
@Using Html.BeginForm("Edit", "CostCentres", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.Hidden("oldid", Model.CostCentreID)
    @<div class="form-group">@Html.LabelFor(Function(m) m.CostCentreID) @Html.TextBoxFor(Function(m) m.CostCentreID, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<div class="checkbox"><label>@Html.CheckBoxFor(Function(m) m.Active) Active</label></div>
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/CostCentres/Delete" data-params='{"id":"@Model.CostCentreID"}' data-confirm="Delete this cost centre?" data-clear="1">Delete</button>
    End If
End Using
