@ModelType PatientDrug
@* A drug row of a patient in the details form; containerPrefix names its fields (Patients[0].Drugs[1]). *@
@Code
    Dim prefix As String = If(ViewData("containerPrefix"), ViewData.TemplateInfo.HtmlFieldPrefix) & "."
End Code
<div class="row drug">
    @Html.Hidden(prefix & "PatientDrugID", Model.PatientDrugID)
    @Html.Hidden(prefix & "PatientID", Model.PatientID)
    @Html.Hidden(prefix & "DrugID", Model.DrugID)
    @Html.Hidden(prefix & "uniqueDrugID", Model.uniqueDrugID)
    @Html.Hidden(prefix & "DoseFrequency", Model.DoseFrequency)
    <div class="col-sm-6"><p class="form-control-static"><i class="fa fa-medkit"></i> @(If(Model.Drug IsNot Nothing, Model.Drug.Description, Model.DrugID))</p></div>
    <div class="col-sm-2"><input class="form-control input-sm" name="@(prefix)NoOfDoses" value="@Model.NoOfDoses" title="Doses" /></div>
    <div class="col-sm-2"><input class="form-control input-sm" name="@(prefix)NoOfDosesDispensed" value="@Model.NoOfDosesDispensed" title="Doses dispensed" /></div>
    @If ViewData("canEdit") = True Then
        @<div class="col-sm-2"><button type="button" class="btn btn-link btn-sm text-danger" data-action="removeDrug" title="Remove"><i class="fa fa-times"></i></button></div>
    End If
</div>
