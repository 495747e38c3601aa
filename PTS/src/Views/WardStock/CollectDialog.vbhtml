<div class="modal-header"><button type="button" class="close" data-dismiss="modal">&times;</button><h4 class="modal-title">Add a collection note</h4></div>
<form class="ws-form" action="@Url.Action("SaveCollection")" data-ws-json="1">
    <div class="modal-body">
        <input type="hidden" name="WardStockTransactionId" value="@ViewBag.WardStockTransactionId" />
        <textarea class="form-control" name="CollectionNote" rows="4" placeholder="Who collected, when and where to"></textarea>
        <p class="ws-message text-danger"></p>
    </div>
    <div class="modal-footer"><button type="submit" class="btn btn-primary">Save note</button></div>
</form>
