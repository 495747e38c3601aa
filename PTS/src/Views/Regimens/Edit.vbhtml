@ModelType Regimen
@Code
    ViewBag.regimenId = Model.RegimenID
End Code
@Using Html.BeginForm("Edit", "Regimens", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.RegimenID)
    @<div class="form-group"><label for="Description">Description</label> @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/Regimens/Delete" data-params='{"id":@Model.RegimenID}' data-confirm="Delete this regimen and its items?" data-clear="1">Delete</button>
    End If
End Using
<h4>Items</h4>
<div id="regimenItems">@Html.Partial("RegimenItemsList", If(Model.RegimenItems, New List(Of RegimenItem)))</div>
<button type="button" class="btn btn-default btn-sm" data-url="/Regimens/CreateRegimenItem?regimenId=@Model.RegimenID" data-method="GET" data-target="#regimenItemForm">New item...</button>
<div id="regimenItemForm"></div>
