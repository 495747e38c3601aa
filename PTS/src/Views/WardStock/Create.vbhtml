@Code
    Dim isDispensary = ViewBag.userDispensaryList IsNot Nothing
    Dim places As IEnumerable(Of SelectListItem)
    If isDispensary Then
        places = CType(ViewBag.userDispensaryList, List(Of Dispensary)).Select(Function(d) New SelectListItem With {.Value = d.DispensaryID, .Text = d.Description})
    Else
        places = CType(ViewBag.userWardList, IEnumerable(Of Ward)).Select(Function(w) New SelectListItem With {.Value = w.WardID, .Text = w.Description})
    End If
    Dim placeField = If(isDispensary, "DispensaryID", "WardID")
    Dim schedules = [Enum].GetValues(GetType(Drug.ControlledDrugCategory)).Cast(Of Drug.ControlledDrugCategory).Where(Function(s) s <> Drug.ControlledDrugCategory.All)
End Code
<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">Add drugs to the stock list</h4></div>
<div class="modal-body">
    <form class="ws-form" action="@Url.Action("Create")">
        <input type="hidden" name="Type" value="@(If(isDispensary, WardStockItem.StockItemType.DispensaryStock, WardStockItem.StockItemType.WardStock))" />
        <div class="form-group"><label>@(If(isDispensary, "Dispensary", "Ward"))</label>
            @Html.DropDownList(placeField, places, New With {.class = "form-control", .id = "wsPlace"})</div>
        <div class="form-group"><label>Drug</label>
            <input class="form-control" data-ws-search="@Url.Action("AddWardStockDrugsSearch", New With {.isDispensary = isDispensary})" data-ws-place="wardID" data-ws-target="#wsDrug" placeholder="Search drugs not yet on the list" />
            <select class="form-control" id="wsDrug" name="DrugID"></select></div>
        <p class="ws-message text-danger"></p>
        <button type="submit" class="btn btn-primary">Add drug</button>
    </form>
    <hr />
    <form class="ws-form" action="@Url.Action("AddAllScheduleDrugs")">
        <input type="hidden" name="isDispensary" value="@(If(isDispensary, "true", "false"))" />
        <input type="hidden" name="WardId" data-ws-from="#wsPlace" />
        <div class="form-group"><label>Add every drug of a schedule</label>
            <select class="form-control" name="Schedule">
                @For Each s In schedules
                    @<option value="@s.ToString()">@PTS.Controllers.PTSShared.GetDisplayName(s)</option>
                Next
            </select></div>
        <p class="ws-message text-danger"></p>
        <button type="submit" class="btn btn-default">Add schedule</button>
    </form>
</div>
