@ModelType WardStockTransaction
@Code
    Dim types = [Enum].GetValues(GetType(WardStockTransaction.TypeOfTransaction)).Cast(Of WardStockTransaction.TypeOfTransaction).
        Where(Function(t) t <> WardStockTransaction.TypeOfTransaction.Balance And t <> WardStockTransaction.TypeOfTransaction.KeyHandover).
        Select(Function(t) New SelectListItem With {.Value = t.ToString(), .Text = PTS.Controllers.PTSShared.GetDisplayName(t), .Selected = (t = Model.TransactionType)})
    Dim patients = CType(ViewBag.patientList, List(Of KeyValuePair(Of String, String)))
End Code
<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">@Model.WardStockItem.Drug.Description (@Model.WardStockItem.Drug.DoseUnits)</h4></div>
<form class="ws-form ws-transaction" action="@Url.Action("SaveTransaction")" data-ws-json="1" data-ws-drug="@Model.WardStockItem.DrugID">
    <div class="modal-body">
        @Html.HiddenFor(Function(m) m.WardStockItemID)
        <div class="row">
            <div class="form-group col-sm-6"><label>Transaction</label>@Html.DropDownList("TransactionType", types, New With {.class = "form-control"})</div>
            <div class="form-group col-sm-2"><label>Stock doses</label><input class="form-control" name="NoOfStockDoses" type="number" step="any" /></div>
            <div class="form-group col-sm-2"><label>Patient own</label><input class="form-control" name="NoOfPatientDoses" type="number" step="any" /></div>
            <div class="form-group col-sm-2"><label>STL/TTO</label><input class="form-control" name="NoOfTTODoses" type="number" step="any" /></div>
        </div>
        <p class="help-block">Enter removals, administrations and destructions as negative doses.</p>
        <div class="row">
            <div class="form-group col-sm-6"><label>Patient (@ViewBag.patientIdDescription)</label>
                <input class="form-control" data-ws-search="@Url.Action("PatientSearch")" data-ws-target="#wsPatient" placeholder="Search by @ViewBag.patientIdDescription" />
                <select class="form-control" id="wsPatient" name="PatientID" data-ws-name="PatientName">
                    <option value=""></option>
                    @If patients IsNot Nothing Then
                        For Each p In patients
                            @<option value="@p.Key">@p.Value</option>
                        Next
                    End If
                </select>
                <input type="hidden" name="PatientName" /></div>
            <div class="form-group col-sm-6"><label>Ward</label>@Html.DropDownList("WardID", CType(ViewBag.Wards, SelectList), "", New With {.class = "form-control"})</div>
        </div>
        <div class="row">
            <div class="form-group col-sm-6"><label>Requisition number</label><input class="form-control" name="RequisitionNumber" /></div>
            <div class="form-group col-sm-6"><label>Supplier</label>
                <input class="form-control" data-ws-search="@Url.Action("SupplierSearch")" data-ws-target="#wsSupplier" placeholder="Search suppliers" />
                <select class="form-control" id="wsSupplier" name="Supplier"><option value=""></option></select></div>
        </div>
        @Html.Partial("_UserAndWitness")
    </div>
    <div class="modal-footer">
        <button type="button" class="btn btn-default ws-check">Check user and witness</button>
        <button type="submit" class="btn btn-primary">Save transaction</button>
    </div>
</form>
