@ModelType PatientViewModel
@Code
    Dim id = Model.PatientViewModelID.ToString
    Dim p = "Patients[" & id & "]."
End Code
<div class="panel panel-default patient" data-patient="@id" data-prefix="Patients[@id]">
    <div class="panel-heading">@Model.PatientDescription @If Model.ShowPatientNo AndAlso ViewData("Index") IsNot Nothing Then @(CInt(ViewData("Index")) + 1) End If
        <span class="duplicate label label-warning @(If(Model.Duplicate = PatientViewModel.Duplicates.NotADuplicate, "hidden", ""))">Possible duplicate: <span class="duplicate-text">@Model.Duplicate.ToString</span></span></div>
    <div class="panel-body row">
        <input type="hidden" name="Patients.Index" value="@id" />
        <input type="hidden" name="@(p)PatientViewModelID" value="@id" />
        <input type="hidden" name="@(p)BookingInViewModelID" value="@Model.BookingInViewModelID" />
        @For Each f In {"ShowNationalID", "ShowLocalID", "ShowTitle", "ShowForename", "ShowFamilyname", "ShowGender", "ShowMobile", "ShowEMail", "ShowAddress", "ShowDOB", "ShowVisitNumber", "ShowCostCentre", "ShowPatientNo", "isRegimen", "LocalIDDescription", "NationalIDDescription", "ItemsDescription"}
            @<input type="hidden" name="@(p & f)" value="@(Convert.ToString(GetType(PatientViewModel).GetProperty(f).GetValue(Model)))" />
        Next
        <input type="hidden" name="@(p)ShowDrugs" value="@CInt(Model.ShowDrugs)" />
        @If Model.ShowNationalID Then
            @<div class="col-md-3 form-group"><label>@Model.NationalIDDescription</label><div class="input-group">
                <input name="@(p)NationalID" value="@Model.NationalID" class="form-control" data-field="NationalID" />
                <span class="input-group-btn"><button type="button" class="btn btn-default patient-lookup" data-idtype="1"><i class="fa fa-search"></i></button></span></div></div>
        End If
        @If Model.ShowLocalID Then
            @<div class="col-md-3 form-group"><label>@Model.LocalIDDescription</label><div class="input-group">
                <input name="@(p)LocalID" value="@Model.LocalID" class="form-control" data-field="LocalID" />
                <span class="input-group-btn"><button type="button" class="btn btn-default patient-lookup" data-idtype="0"><i class="fa fa-search"></i></button></span></div></div>
        End If
        @If Model.ShowTitle Then
            @<div class="col-md-1 form-group"><label>Title</label><select name="@(p)Title" class="form-control" data-field="Title">
                @For Each t In [Enum].GetValues(GetType(PatientViewModel.Titles))
                    @<option value="@CInt(t)" @(If(t = Model.Title, "selected", ""))>@t.ToString</option>
                Next
            </select></div>
        End If
        @If Model.ShowForename Then
            @<div class="col-md-2 form-group"><label>Forename</label><input name="@(p)Forename" value="@Model.Forename" class="form-control" data-field="Forename" /></div>
        End If
        @If Model.ShowFamilyname Then
            @<div class="col-md-2 form-group"><label>Family name</label><input name="@(p)FamilyName" value="@Model.FamilyName" class="form-control" data-field="FamilyName" /></div>
        End If
        @If Model.ShowGender Then
            @<div class="col-md-1 form-group"><label>Gender</label><select name="@(p)Gender" class="form-control" data-field="Gender">
                @For Each g In [Enum].GetValues(GetType(PatientViewModel.Genders))
                    @<option value="@CInt(g)" @(If(g = Model.Gender, "selected", ""))>@g.ToString</option>
                Next
            </select></div>
        End If
        @If Model.ShowDOB Then
            @<div class="col-md-2 form-group"><label>Date of birth</label><input type="date" name="@(p)DOB" value="@(If(Model.DOB.HasValue, Model.DOB.Value.ToString("yyyy-MM-dd"), ""))" class="form-control" data-field="DOB" /></div>
        End If
        @If Model.ShowMobile Then
            @<div class="col-md-2 form-group"><label>Mobile</label><input name="@(p)Mobile" value="@Model.Mobile" class="form-control" data-field="Mobile" /></div>
        Else
            @<input type="hidden" name="@(p)Mobile" value="@Model.Mobile" data-field="Mobile" />
        End If
        @If Model.ShowEMail Then
            @<div class="col-md-3 form-group"><label>E-mail</label><input name="@(p)EMail" value="@Model.EMail" class="form-control" data-field="EMail" /></div>
        Else
            @<input type="hidden" name="@(p)EMail" value="@Model.EMail" data-field="EMail" />
        End If
        @If Model.ShowAddress Then
            @<div class="col-md-6 form-group"><label>Address</label><input name="@(p)Address" value="@Model.Address" class="form-control" data-field="Address" /></div>
        End If
        @If Model.ShowVisitNumber Then
            @<div class="col-md-2 form-group"><label>Visit number</label><input name="@(p)VisitNumber" value="@Model.VisitNumber" class="form-control" /></div>
        End If
        @If Model.ShowCostCentre AndAlso ViewBag.CostCentres IsNot Nothing Then
            @<div class="col-md-3 form-group"><label>Cost centre</label>@Html.DropDownList(p & "CostCentre", New SelectList(CType(ViewBag.CostCentres, SelectList).Items, "CostCentreID", "Description", Model.CostCentre), "", New With {.class = "form-control"})</div>
        End If
        @If Model.ShowDrugs = PrescriptionType.DrugEntry.NoDrug Then
            @<div class="col-md-2 form-group"><label>@Model.ItemsDescription</label><input type="number" name="@(p)NoOfItems" value="@Model.NoOfItems" class="form-control" /></div>
            @<div class="col-md-2 form-group"><label>Dispensed</label><input type="number" name="@(p)NoOfItemsDispensed" value="@Model.NoOfItemsDispensed" class="form-control" /></div>
        Else
            @<div class="col-md-12">
                <table class="table table-condensed drugs" data-showdrugs="@CInt(Model.ShowDrugs)">
                    <tbody>
                        @If Model.Drugs IsNot Nothing Then
                            For Each d In Model.Drugs
                                @Html.Partial("~/Views/Shared/EditorTemplates/PatientDrugViewModel.vbhtml", d, New ViewDataDictionary From {{"containerPrefix", "Patients[" & id & "]"}, {"showDrugs", CInt(Model.ShowDrugs).ToString}, {"newdrugfooterid", "newDrugFooter" & id}})
                            Next
                        End If
                    </tbody>
                    <tfoot id="newDrugFooter@(id)" class="@(If(Model.ShowDrugs = PrescriptionType.DrugEntry.SingleDrug AndAlso Model.Drugs IsNot Nothing AndAlso Model.Drugs.Count > 0, "hidden", ""))">
                        <tr><td colspan="4"><div class="input-group"><input class="form-control drug-search" placeholder="Find a drug" data-target="#drugChoice@(id)" /><select id="drugChoice@(id)" class="form-control drug-choice"></select></div></td></tr>
                    </tfoot>
                </table>
            </div>
        End If
    </div>
</div>
