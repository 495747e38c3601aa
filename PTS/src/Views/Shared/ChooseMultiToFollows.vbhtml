@ModelType Prescription
@* The patients (or their drugs) of a prescription to move onto a new "to follow" prescription. A patient with drugs is chosen through its drugs, each with its dispensed doses. *@
<form id="toFollowForm" class="well well-sm">
    @For Each p In Model.Patients
        @<div class="checkbox"><label><input type="checkbox" name="patientOrDrugIds" value="@p.PatientID" data-items="@p.NoOfItemsDispensed" disabled="@(p.Drugs IsNot Nothing AndAlso p.Drugs.Any)" /> @p.FullNameNoDOB (@p.NoOfItems items)</label></div>
        For Each d In If(p.Drugs, New List(Of PatientDrug))
            @<div class="checkbox" style="margin-left:20px"><label><input type="checkbox" name="drugIds" value="@d.DrugID" data-items="@d.NoOfDosesDispensed" /> @(If(d.Drug IsNot Nothing, d.Drug.Description, d.DrugID))</label></div>
        Next
    Next
    <button type="button" class="btn btn-primary" data-action="toFollowSave">Create to follow</button>
</form>
