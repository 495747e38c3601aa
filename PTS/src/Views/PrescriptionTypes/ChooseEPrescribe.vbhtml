<div class="form-inline">
    <input name="orderType" class="form-control input-sm" placeholder="Order type" />
    <input name="subType" class="form-control input-sm" placeholder="Sub type" />
</div>
