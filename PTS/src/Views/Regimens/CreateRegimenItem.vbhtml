@Using Html.BeginForm("AddRegimenItemToRegimen", "Regimens", FormMethod.Post, New With {.data_target = "#regimenItems"})
    @Html.AntiForgeryToken()
    @Html.Hidden("RegimenID", ViewBag.regimenId)
    @<div class="form-group"><label>Prescription type</label> @Html.DropDownList("PrescriptionTypeID", New SelectList(CType(ViewBag.PrescriptionTypes, IEnumerable(Of PrescriptionType)), "PrescriptionTypeID", "Description"), New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Drug code</label> @Html.TextBox("DrugID", Nothing, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Schedule (days)</label> @Html.TextBox("Schedule", 0, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Doses</label> @Html.TextBox("Doses", 1, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Repetitions</label> @Html.TextBox("WeeklyRepititions", 1, New With {.class = "form-control"})</div>
    @<div class="form-group"><label>Every</label> @Html.DropDownList("RepetitionType", EnumHelper.GetSelectList(GetType(RegimenItem.RepetitionTypes)), New With {.class = "form-control"})</div>
    @<button type="submit" class="btn btn-primary btn-sm">Add item</button>
End Using
