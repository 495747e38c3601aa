@ModelType CDReasonForAmendment
@Using Html.BeginForm("Edit", "CDReasons", FormMethod.Post)
    @Html.AntiForgeryToken()
    @Html.ValidationSummary(False, "", New With {.class = "text-danger"})
    @Html.HiddenFor(Function(m) m.CDReasonForAmendmentID)
    @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.Type) @Html.EnumDropDownListFor(Function(m) m.Type, New With {.class = "form-control"})</div>
    @<div class="form-group">@Html.LabelFor(Function(m) m.ApplicableRegisters) @Html.EnumDropDownListFor(Function(m) m.ApplicableRegisters, New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary">Save</button>
    If ViewBag.canDelete Then
        @<button type="button" class="btn btn-danger" data-url="/CDReasons/Delete" data-params='{"id":@Model.CDReasonForAmendmentID}' data-confirm="Delete this reason?" data-clear="1">Delete</button>
    End If
End Using
