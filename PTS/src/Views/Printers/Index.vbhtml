@Code
    ViewBag.Title = PTS.My.Resources.DisplayResources.Printer
End Code
<h2>Printers</h2>
<div class="row">
    <div class="col-md-4">
        <input id="labelsSearch" class="form-control" placeholder="Search printers" autocomplete="off" data-url="@Url.Action("PrintersSearch")" data-edit="@Url.Action("Edit")?id=" />
        <div id="labelsResults" class="list-group"></div>
        <p>
            <button class="btn btn-default" data-get="@Url.Action("GetDispensariesChooser")?printerId=0&amp;ShowPath=true">New printer</button>
            <button class="btn btn-default" data-post="@Url.Action("ClearPrintQueue")" data-confirm="Clear the print queue?">Clear print queue</button>
        </p>
    </div>
    <div class="col-md-8" id="labelsPanel"></div>
</div>
@Section scripts
    <script src="~/Scripts/labels.js"></script>
End Section
