@Code
    ViewBag.Title = PTS.My.Resources.DisplayResources.BarcodeSheet
End Code
<h2>Barcode sheets</h2>
<div class="row">
    <div class="col-md-3">
        <input id="labelsSearch" class="form-control" placeholder="Search barcode sheets" autocomplete="off" data-url="@Url.Action("BarcodeSheetsSearch")" data-edit="@Url.Action("Edit")?id=" />
        <div id="labelsResults" class="list-group"></div>
        <p><button class="btn btn-default" data-post="@Url.Action("Create")" data-then="@Url.Action("Edit")?id=">New barcode sheet</button></p>
    </div>
    <div class="col-md-9" id="labelsPanel"></div>
</div>
@Section scripts
    <script src="~/Scripts/labels.js"></script>
End Section
