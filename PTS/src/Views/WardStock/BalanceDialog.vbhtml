@ModelType WardStockTransaction
<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">Balance check: @Model.WardStockItem.Drug.Description</h4></div>
<form class="ws-form ws-transaction" action="@Url.Action("SaveTransaction")" data-ws-json="1" data-ws-drug="@Model.WardStockItem.DrugID">
    <div class="modal-body">
        @Html.HiddenFor(Function(m) m.WardStockItemID)
        @Html.HiddenFor(Function(m) m.TransactionType)
        <p>Stock doses @Model.WardStockItem.NoOfStockDoses.ToString("0.##"), patient own doses @Model.WardStockItem.NoOfPatientDoses.ToString("0.##"), STL/TTO doses @Model.WardStockItem.NoOfTTODoses.ToString("0.##").</p>
        @Html.Partial("_UserAndWitness")
    </div>
    <div class="modal-footer">
        <button type="button" class="btn btn-default ws-check">Check user and witness</button>
        <button type="submit" class="btn btn-primary">Record balance check</button>
    </div>
</form>
