@Code
    ViewBag.Title = "Activities"
End Code
<div id="admin1" data-search="/Activities/ActivitiesSearch" data-edit="/Activities/Edit">
    @Html.AntiForgeryToken()
    <h2>@ViewBag.Title</h2>
    <div class="row">
        <div class="col-md-4">
            <input id="admin1Search" class="form-control" placeholder="Search" autocomplete="off" />
            <div id="admin1Results" class="list-group"></div>
            <button type="button" class="btn btn-default" data-url="/Activities/Create" data-method="GET">New activity</button>
        </div>
        <div class="col-md-8"><p id="admin1Message"></p><div id="admin1Panel"></div></div>
    </div>
</div>
@Section scripts
    <script src="~/Scripts/admin1.js"></script>
End Section
