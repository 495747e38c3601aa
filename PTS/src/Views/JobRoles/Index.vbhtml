@Code
    ViewBag.Title = "Job roles"
End Code
<div id="admin1" data-search="/JobRoles/JobrolesSearch" data-edit="/JobRoles/Edit">
    @Html.AntiForgeryToken()
    <h2>@ViewBag.Title</h2>
    <div class="row">
        <div class="col-md-4">
            <input id="admin1Search" class="form-control" placeholder="Search" autocomplete="off" />
            <div id="admin1Results" class="list-group"></div>
            <button type="button" class="btn btn-default" data-url="/JobRoles/GetJobRolesChooser" data-method="GET" data-target="#jobRoleTemplates">New job role from a template...</button>
            <div id="jobRoleTemplates"></div>
            <button type="button" class="btn btn-default" data-url="/JobRoles/Create" data-method="GET" data-inputs="#jobRoleTemplates">Create</button>
            <button type="button" class="btn btn-default" data-url="/JobRoles/EditAD" data-method="GET">Active Directory groups</button>
        </div>
        <div class="col-md-8"><p id="admin1Message"></p><div id="admin1Panel"></div></div>
    </div>
</div>
@Section scripts
    <script src="~/Scripts/admin1.js"></script>
End Section
