@Code
    ViewBag.Title = "Drugs"
End Code
<div id="admin1" data-search="/Drugs/DrugsSearch" data-edit="/Drugs/Edit">
    @Html.AntiForgeryToken()
    <h2>@ViewBag.Title</h2>
    <div class="row">
        <div class="col-md-4">
            <input id="admin1Search" class="form-control" placeholder="Search" autocomplete="off" />
            <div id="admin1Results" class="list-group"></div>
            <form action="/Drugs/Create" method="post" class="form-inline">
                <input name="drugID" class="form-control" placeholder="Drug code" />
                <input name="description" class="form-control" placeholder="Description" />
                <button type="submit" class="btn btn-default">Create or update</button>
            </form>
        </div>
        <div class="col-md-8"><p id="admin1Message"></p><div id="admin1Panel"></div></div>
    </div>
</div>
@Section scripts
    <script src="~/Scripts/admin1.js"></script>
End Section
