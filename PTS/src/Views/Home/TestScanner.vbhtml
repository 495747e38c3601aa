@Code
    ViewBag.Title = "Test scanner"
End Code
<h2>@ViewBag.Title</h2>
<form id="scannerForm" class="form-horizontal" style="max-width:600px">
    <div class="form-group"><label class="col-sm-3 control-label">User</label><div class="col-sm-9">@Html.DropDownList("userBarcode", CType(ViewBag.users, SelectList), New With {.class = "form-control"})</div></div>
    <div class="form-group"><label class="col-sm-3 control-label">Activity</label><div class="col-sm-9">@Html.DropDownList("activityId", CType(ViewBag.events, SelectList), New With {.class = "form-control"})</div></div>
    <div class="form-group"><label class="col-sm-3 control-label">Prescription, or dispensary for a pharmacist</label><div class="col-sm-9"><input name="targetId" class="form-control" /></div></div>
    <div class="form-group"><div class="col-sm-offset-3 col-sm-9"><button type="button" class="btn btn-primary" data-action="scan">Scan</button></div></div>
</form>
<pre id="scannerResult"></pre>
@Section scripts
    <script src="~/Scripts/home.js"></script>
    <script>pts.home.scanner();</script>
End Section
