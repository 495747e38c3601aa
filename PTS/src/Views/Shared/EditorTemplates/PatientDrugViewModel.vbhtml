@ModelType PatientDrugViewModel
@Code
    Dim id = Model.PatientDrugViewModelID.ToString
    Dim p = ViewData("containerPrefix") & ".Drugs[" & id & "]."
End Code
<tr class="drug" data-footer="@ViewData("newdrugfooterid")" data-showdrugs="@ViewData("showDrugs")">
    <td>@(If(Model.Drug IsNot Nothing, Model.Drug.Description, Model.DrugID)) @If Model.IsWardStock Then @<span class="label label-info">Ward stock</span> End If
        <input type="hidden" name="@(ViewData("containerPrefix")).Drugs.Index" value="@id" />
        <input type="hidden" name="@(p)PatientDrugViewModelID" value="@id" />
        <input type="hidden" name="@(p)PatientViewModelID" value="@Model.PatientViewModelID" />
        <input type="hidden" name="@(p)DrugID" value="@Model.DrugID" />
        <input type="hidden" name="@(p)NoOfDoses" value="@Model.NoOfDoses" />
        <input type="hidden" name="@(p)IsWardStock" value="@Model.IsWardStock.ToString" />
        <input type="hidden" name="@(p)ShowDoseUnits" value="@Model.ShowDoseUnits.ToString" />
        <input type="hidden" name="@(p)ShowDoseFrequency" value="@Model.ShowDoseFrequency.ToString" /></td>
    <td><input type="@(If(Model.ShowDoseUnits, "number", "hidden"))" step="any" name="@(p)NoOfDosesDispensed" value="@Model.NoOfDosesDispensed" class="form-control input-sm" placeholder="Doses" /> @(If(Model.ShowDoseUnits AndAlso Model.Drug IsNot Nothing, Model.Drug.DoseUnits.ToString, ""))</td>
    <td>@If Model.ShowDoseFrequency Then @<input name="@(p)DoseFrequency" value="@Model.DoseFrequency" class="form-control input-sm" placeholder="Frequency" /> End If</td>
    <td><button type="button" class="btn btn-link remove-row"><i class="fa fa-times"></i></button></td>
</tr>
