@Code
    Layout = "~/Views/Shared/_Layout.vbhtml"
End Code
<h2>@ViewBag.Title</h2>
<div class="row">
    <div class="col-md-3">
        <input id="adminSearch" class="form-control" placeholder="Search" autocomplete="off" data-url="@ViewBag.Search" data-method="@ViewBag.SearchMethod" data-edit="@ViewBag.Edit" data-bulk="@ViewBag.Bulk" />
        <div id="adminResults" class="list-group"></div>
        @RenderBody()
    </div>
    <div class="col-md-9"><p id="adminMessage" class="text-success"></p><div id="adminPanel"></div></div>
</div>
<div id="adminChooser"></div>
@Section scripts
    <script src="~/Scripts/admin2.js"></script>
End Section
